''' <summary>
''' Shared state and enumerations of the program. mf is the running MainForm; each MainForm
''' constructor sets it, so the other forms reach the one that made them.
''' </summary>
Public Module TAD

    Friend mf As MainForm

    ''' <summary>
    ''' Same values as Word's WdNumberingRule, so a value can be handed to FootnoteOptions and
    ''' EndnoteOptions.NumberingRule as it is.
    ''' </summary>
    Public Enum NumberingRule
        RestartContinuous = 0
        RestartSection = 1
        RestartPage = 2
    End Enum

    ''' <summary>
    ''' Affiliate of an affiVersion build. GJ, LX, LY, TX and ZZ name Chinese affiliates (ZZ takes
    ''' its name from the utils folder); DP, SP and TD name English ones.
    ''' </summary>
    Public Enum AffiNameCh
        GJ
        LX
        LY
        TX
        ZZ
        DP
        SP
        TD
    End Enum

    Public Enum MultiFigLayoutSelInfo
        InvalidSel
        InlineShapes2toInfinity
        ShapeRanges2toInfinity
    End Enum

End Module
