namespace WordAddin_NIC
{
    // Strings of the add-in (Connect's messages and supertips), in the program's default language.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute(), global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class AddinStrings
    {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal AddinStrings()
        {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("WordAddin_NIC.AddinStrings", typeof(AddinStrings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string msgAddinAlreadyStarted
        {
            get
            {
                return ResourceManager.GetString("msgAddinAlreadyStarted", resourceCulture);
            }
        }

        internal static string msgExcept
        {
            get
            {
                return ResourceManager.GetString("msgExcept", resourceCulture);
            }
        }

        internal static string msgHelpDocNotFound
        {
            get
            {
                return ResourceManager.GetString("msgHelpDocNotFound", resourceCulture);
            }
        }

        internal static string msgTadAlreadyUnhooked
        {
            get
            {
                return ResourceManager.GetString("msgTadAlreadyUnhooked", resourceCulture);
            }
        }

        internal static string msgTadFailed2Start
        {
            get
            {
                return ResourceManager.GetString("msgTadFailed2Start", resourceCulture);
            }
        }

        internal static string msgTadFailed2StartCause
        {
            get
            {
                return ResourceManager.GetString("msgTadFailed2StartCause", resourceCulture);
            }
        }

        internal static string tttDelNote
        {
            get
            {
                return ResourceManager.GetString("tttDelNote", resourceCulture);
            }
        }

        internal static string tttGrpMainFuncsDL
        {
            get
            {
                return ResourceManager.GetString("tttGrpMainFuncsDL", resourceCulture);
            }
        }

        internal static string tttInsertCircledNum
        {
            get
            {
                return ResourceManager.GetString("tttInsertCircledNum", resourceCulture);
            }
        }

        internal static string tttInsertEndnote
        {
            get
            {
                return ResourceManager.GetString("tttInsertEndnote", resourceCulture);
            }
        }

        internal static string tttInsertFootnote
        {
            get
            {
                return ResourceManager.GetString("tttInsertFootnote", resourceCulture);
            }
        }

        internal static string tttIntroPWS
        {
            get
            {
                return ResourceManager.GetString("tttIntroPWS", resourceCulture);
            }
        }

        internal static string tttIntroTAD
        {
            get
            {
                return ResourceManager.GetString("tttIntroTAD", resourceCulture);
            }
        }

        internal static string tttIntroTMK
        {
            get
            {
                return ResourceManager.GetString("tttIntroTMK", resourceCulture);
            }
        }

        internal static string tttNoteJump
        {
            get
            {
                return ResourceManager.GetString("tttNoteJump", resourceCulture);
            }
        }

        internal static string tttSortEntCircledNum
        {
            get
            {
                return ResourceManager.GetString("tttSortEntCircledNum", resourceCulture);
            }
        }

        internal static string tttSortFntCircledNum
        {
            get
            {
                return ResourceManager.GetString("tttSortFntCircledNum", resourceCulture);
            }
        }

        internal static string tttSortSeqCircledNum
        {
            get
            {
                return ResourceManager.GetString("tttSortSeqCircledNum", resourceCulture);
            }
        }

        internal static string tttToggleFieldCodes
        {
            get
            {
                return ResourceManager.GetString("tttToggleFieldCodes", resourceCulture);
            }
        }
    }
}
