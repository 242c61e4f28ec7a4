namespace WordAddin_NIC
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), global::System.Diagnostics.DebuggerNonUserCodeAttribute(), global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resource1
    {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resource1()
        {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("WordAddin_NIC.Resource1", typeof(Resource1).Assembly);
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
        
        internal static System.Drawing.Bitmap CircledNumber_32
        {
            get
            {
                object obj = ResourceManager.GetObject("CircledNumber_32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap DelFootNote_16
        {
            get
            {
                object obj = ResourceManager.GetObject("DelFootNote_16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap Exit_32
        {
            get
            {
                object obj = ResourceManager.GetObject("Exit_32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap InsertFootNote_16
        {
            get
            {
                object obj = ResourceManager.GetObject("InsertFootNote_16", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap Notes_AddCircles
        {
            get
            {
                object obj = ResourceManager.GetObject("Notes_AddCircles", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap Notes_NoteJump
        {
            get
            {
                object obj = ResourceManager.GetObject("Notes_NoteJump", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap Notes_SortNotes
        {
            get
            {
                object obj = ResourceManager.GetObject("Notes_SortNotes", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap Para_CircledNum
        {
            get
            {
                object obj = ResourceManager.GetObject("Para_CircledNum", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap pws_icon_32
        {
            get
            {
                object obj = ResourceManager.GetObject("pws_icon_32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }

        internal static string RibbonNIC
        {
            get
            {
                return ResourceManager.GetString("RibbonNIC", resourceCulture);
            }
        }

        internal static System.Drawing.Bitmap Selected
        {
            get
            {
                object obj = ResourceManager.GetObject("Selected", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap Setup
        {
            get
            {
                object obj = ResourceManager.GetObject("Setup", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap tmk_32
        {
            get
            {
                object obj = ResourceManager.GetObject("tmk_32", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap z_main_func
        {
            get
            {
                object obj = ResourceManager.GetObject("z_main_func", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        internal static System.Drawing.Bitmap z_switch
        {
            get
            {
                object obj = ResourceManager.GetObject("z_switch", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
