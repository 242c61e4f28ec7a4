' Keeps a list of recent files and the application's settings in one XML tree, which is stored
' encrypted in a single file. The constructor loads that file. When the file is missing, it builds
' a default tree, merges in values from the newest earlier settings file in a sibling folder, and
' saves the result at once. It then fills a queue from the PicItem entries. AddMenuItems keeps
' that queue and a menu's drop-down slots in step, and UpdateMruXmlFile writes the queue back as
' PicItem elements. The other Update methods each change part of the tree and rewrite the whole
' file; the CreateXElem helpers build element shapes whose names are what the setters and the
' merge look up.
Imports System.IO
Imports System.Text

''' <summary>
''' Construction can write to disk: when the path is absent, the file is built, merged and saved
''' before the constructor returns.
''' </summary>
Public Class Mru
    ''' <summary>
    ''' The order of calls matters. The caption list must exist before InitMruXElem can add to it
    ''' from an earlier file. The queue must exist and the tree must be loaded before PopulateMruQue
    ''' reads the PicItem nodes. mruItemCount caps the queue and is the number of menu slots that
    ''' AddMenuItems writes into. Any failure to read, decrypt or parse an existing file propagates
    ''' out of the constructor.
    ''' </summary>
    Public Sub New(xmlPath As String, mruItemCount As Integer)
        mruXPath = xmlPath
        mruCount = mruItemCount
        mruQue = New Queue(Of ValuePair)
        InitVars()
        InitMruXElem()
        PopulateMruQue()
    End Sub

    ''' <summary>
    ''' Makes newFileName the current item in both the queue and the menu. If the name is already
    ''' shown in an enabled slot, nothing changes, not even the check marks. The queue is not
    ''' written to disk here; UpdateMruXmlFile does that. mnuItem must hold at least as many
    ''' drop-down entries as the queue can hold, each a ToolStripMenuItem.
    ''' </summary>
    Public Sub AddMenuItems(newFileName As String, mnuItem As ToolStripMenuItem)
        Dim m As ToolStripMenuItem
        Dim vp As New ValuePair
        Dim mruIndex As Integer
        Dim item As ValuePair
        If CheckForUniqueItem(newFileName, mnuItem) Then
            vp.Name = newFileName
            vp.State = 1
            ' Both clears run before the add, so only the new entry ends up checked and only it
            ' carries State 1.
            UncheckAllMruDropDownItems(mnuItem)
            UncheckAllMruQueStates()
            ' While there is room, the new entry is last in the queue, so after enqueueing its
            ' slot index is Count - 1. With mruCount 4 and two items queued, Count becomes 3, so
            ' slot 2 is labelled, checked, enabled and made visible. Being enabled lets
            ' CheckForUniqueItem see it on the next call.
            If mruQue.Count < mruCount Then
                mruQue.Enqueue(vp)
                m = CType(mnuItem.DropDownItems(mruQue.Count - 1), ToolStripMenuItem)
                With m
                    .Text = vp.Name
                    .Checked = True
                    .Enabled = True
                    .Visible = True
                End With
            Else
                ' When the queue is full, the oldest entry at the front is dropped and every slot
                ' is relabelled in queue order, oldest at the top. With mruCount 3 holding A, B,
                ' C, adding D leaves B, C, D in slots 0 to 2. Only Text changes, so the slots keep
                ' the Enabled and Visible state they already had.
                mruIndex = 0
                mruQue.Dequeue()
                mruQue.Enqueue(vp)
                For Each item In mruQue
                    With mnuItem.DropDownItems(mruIndex)
                        .Text = item.Name
                    End With
                    mruIndex += 1
                Next
                ' After the relabelling, the newest entry is in the last slot, so that slot gets
                ' the check mark.
                m = CType(mnuItem.DropDownItems(mruCount - 1), ToolStripMenuItem)
                m.Checked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' For Each casts every drop-down entry to ToolStripMenuItem, so a separator or any other item
    ''' type in the list throws InvalidCastException.
    ''' </summary>
    Public Sub UncheckAllMruDropDownItems(mnuItem As ToolStripMenuItem)
        Dim m As ToolStripMenuItem
        For Each m In mnuItem.DropDownItems
            With m
                .Checked = False
            End With
        Next
    End Sub
    ''' <summary>
    ''' ValuePair is a class, so setting State through the loop variable changes the object held in
    ''' the queue. This resets every queued entry to 0 before the new entry is added with 1.
    ''' </summary>
    Public Sub UncheckAllMruQueStates()
        Dim item As ValuePair
        Dim idx As Integer = 0
        For Each item In mruQue
            item.State = 0
            idx += 1
        Next
    End Sub

    ''' <summary>
    ''' Each single-value setter replaces the text of one child of the root and then rewrites the
    ''' whole encrypted file, so every call costs a full serialize, encrypt and write. Element
    ''' returns Nothing when the child is missing, and the assignment then throws; the child has to
    ''' come from CreateXElem4Mru or from a merged earlier file. These setters go through Visual
    ''' Basic string conversion and store Booleans as True or False. The element constructors in
    ''' CreateXElem4Mru write them through LINQ to XML as true or false.
    ''' </summary>
    Public Sub UpdateMruXmlFileWpsVersion(wpsVersion As Boolean)
        mruXElem.Element("WpsVersion").Value = wpsVersion
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileEmailRC(emailRC As String)
        mruXElem.Element("EmailRC").Value = emailRC
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileEmailTC(emailTC As String)
        mruXElem.Element("EmailTC").Value = emailTC
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileSerialNum(serialNum As String)
        mruXElem.Element("SerialNumber").Value = serialNum
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileNicId(nicId As String)
        mruXElem.Element("NicId").Value = nicId
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileRegTime(regTime As String)
        mruXElem.Element("RegTime").Value = regTime
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' The Integer is stored as its text through the same conversion; the rest of the tree is saved
    ''' unchanged along with it.
    ''' </summary>
    Public Sub UpdateMruXmlFilePurchPeriod(purchPeriod As Integer)
        mruXElem.Element("PurchPeriod").Value = purchPeriod
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileSuppressTrialNotify(suppressTrialNotify As Boolean)
        mruXElem.Element("SuppressTrialNotify").Value = suppressTrialNotify
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileMisc(misc As String)
        mruXElem.Element("Miscellaneous").Value = misc
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileFnsbW(fnsbw As String)
        mruXElem.Element("FnSBW").Value = fnsbw
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileFnsbX(fnsbx As String)
        mruXElem.Element("FnSBX").Value = fnsbx
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' A Decimal goes through the same Visual Basic conversion to text before it is stored.
    ''' </summary>
    Public Sub UpdateMruXmlFileCountLeft(countLeft As Decimal)
        mruXElem.Element("CountLeft").Value = countLeft
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileRefFormatSimplified(rfs As Boolean)
        mruXElem.Element("RefFormatSimplified").Value = rfs
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileNavSelectOn(nso As Boolean)
        mruXElem.Element("NavSelectOn").Value = nso
        MruSave(mruXPath)
    End Sub
    Public Sub UpdateMruXmlFileLockAspectOn(lao As Boolean)
        mruXElem.Element("LockAspectOn").Value = lao
        MruSave(mruXPath)
    End Sub
    Friend Sub UpdateMruXmlFileRSCount(rsCount As Integer)
        mruXElem.Element("RSCount").Value = rsCount
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' Sets two nested values and three top-level values, then saves once, so all five reach the
    ''' file in one write. PicSize must still have its height and width children, as CreateXElem4Mru
    ''' builds them.
    ''' </summary>
    Friend Sub UpdateMruXmlFileFigureSize(picSize As PictureSize, bChangePicHeight As Boolean, bChangePicWidth As Boolean, bAutoChangePicSize As Boolean)
        With mruXElem.Element("PicSize")
            .Element("height").Value = picSize.height
            .Element("width").Value = picSize.width
        End With
        With mruXElem
            .Element("ChangePicHeight").Value = bChangePicHeight
            .Element("ChangePicWidth").Value = bChangePicWidth
            .Element("AutoChangePicSize").Value = bAutoChangePicSize
        End With
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' The child names here must match the ones CreateXElem4ThreeLineTabSetup produces, because
    ''' that helper builds the default ThreeLineTab element this method edits.
    ''' </summary>
    Friend Sub UpdateMruXmlFileThreeLineTab(tlt As ThreeLineTable)
        With mruXElem.Element("ThreeLineTab")
            .Element("rowCnt").Value = tlt.rowCnt
            .Element("colCnt").Value = tlt.colCnt
            .Element("thinRowNum").Value = tlt.thinRowNum
            .Element("thinWidth").Value = tlt.thinWidth
            .Element("thickWidth").Value = tlt.thickWidth
        End With
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' The three child names must match those created for ParaDelSpaces in CreateXElem4Mru, where
    ''' each starts as False.
    ''' </summary>
    Friend Sub UpdateMruXmlFileParaDelSpaces(ds As ParaDelSpaces)
        With mruXElem.Element("ParaDelSpaces")
            .Element("halfWidthSpace").Value = ds.halfWidthSpace
            .Element("fullWidthSpace").Value = ds.fullWidthSpace
            .Element("nonBreakSpace").Value = ds.nonBreakSpace
        End With
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' ParaClear's four children start at 0 in CreateXElem4Mru; this overwrites all four and saves.
    ''' </summary>
    Friend Sub UpdateMruXmlFileParaClear(pac As ParaClear)
        With mruXElem.Element("ParaClear")
            .Element("space").Value = pac.space
            .Element("emptyPara").Value = pac.emptyPara
            .Element("punc").Value = pac.punc
            .Element("alphaNumeric").Value = pac.alphaNumeric
        End With
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' Overwrites all six CircleNum children. In the default tree, num starts at 1, autoIncre at
    ''' True and seqName at CirNum.
    ''' </summary>
    Friend Sub UpdateMruXmlFileCircleNum(cn As CircleNum)
        With mruXElem.Element("CircleNum")
            .Element("num").Value = cn.num
            .Element("superScript").Value = cn.superScript
            .Element("autoIncre").Value = cn.autoIncre
            .Element("noNum").Value = cn.noNum
            .Element("seqField").Value = cn.seqField
            .Element("seqName").Value = cn.seqName
        End With
        MruSave(mruXPath)
    End Sub
    ''' <summary>
    ''' Rebuilds RSHeadingNames as one HN child per string, in list order; an empty list leaves the
    ''' element empty. Nothing is saved here, so the names reach disk only with the next call that
    ''' runs MruSave.
    ''' </summary>
    Public Sub UpdateMruXmlFileRSHeadingNames(ByRef hns As List(Of String))
        Dim hn As String
        With mruXElem.Element("RSHeadingNames")
            .RemoveNodes()
            For Each hn In hns
                .Add(New XElement("HN", hn))
            Next
        End With
    End Sub
    ''' <summary>
    ''' Clears the children of ThesisTemplateSetups and writes one TemplateSetup per list entry, in
    ''' list order. RemoveNodes leaves attributes alone, so CurTemplateSetupID keeps its value.
    ''' UpdateMruXmlFile calls this just before it saves.
    ''' </summary>
    Private Sub UpdateMruXmlFileThesisTemplateSetups(ByRef thesisTemplateSetups As List(Of TemplateSetup))
        Dim templateSetup As TemplateSetup
        With mruXElem.Element("ThesisTemplateSetups")
            .RemoveNodes()
            For Each templateSetup In thesisTemplateSetups
                .Add(CreateXElem4ThesisTemplateSetup(templateSetup))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Puts the recent-file queue, the footnote fields and the template setups into the tree and
    ''' saves once. Queue changes made by AddMenuItems persist only through this call.
    ''' </summary>
    Public Sub UpdateMruXmlFile(formColor As Integer, fnIndent As Boolean, fnSepIndent As Boolean, numberStyle As String, _
                                numberRule As Integer, fnSBV As Decimal, fnSBU As Integer, quickScrollDoc As Boolean, curTemplateSetupID As Integer, _
                                ByRef thesisTemplateSetups As List(Of TemplateSetup))
        Dim node As XElement
        Dim item As ValuePair
        ' Removes every PicItem anywhere in the tree, then adds one per queued entry under
        ' PicItems, oldest first. Each carries State as its text and the file name as its Name
        ' attribute. PopulateMruQue reads them back in the same document order, so the queue order
        ' survives a restart.
        mruXElem.Descendants("PicItem").Remove()
        For Each item In mruQue
            node = New XElement("PicItem", item.State, _
                                New XAttribute("Name", item.Name))
            mruXElem.Element("PicItems").Add(node)
        Next

        With mruXElem
            .Element("FormColor").Value = formColor
            .Element("FnIndent").Value = fnIndent
            .Element("FnSepIndent").Value = fnSepIndent
            .Element("NumberStyle").Value = numberStyle
            .Element("NumberRule").Value = numberRule
            .Element("FnSBV").Value = fnSBV
            .Element("FnSBU").Value = fnSBU
            .Element("QuickScrollDoc").Value = quickScrollDoc
        End With

        ' The attribute is set before the children are rebuilt. The helper's RemoveNodes keeps
        ' attributes, so this value survives the rebuild.
        mruXElem.Element("ThesisTemplateSetups").Attribute("CurTemplateSetupID").Value = curTemplateSetupID
        UpdateMruXmlFileThesisTemplateSetups(thesisTemplateSetups)

        MruSave(mruXPath)
    End Sub

    ''' <summary>
    ''' Uses the same passphrase, salt and key size as Decrypt but a different initVector.
    ''' GetPrevMru falls back to it when the output of Decrypt does not parse as XML, so earlier
    ''' files written with that vector can still be read.
    ''' </summary>
    Private Function Decrypt0(cipherText As String) As String
        Dim passPhrase As String = "PASSPHRASE_PLACEHOLDER"
        Dim saltValue As String = "SALT_PLACEHOLDER"
        Dim initVector As String = "OLD_IV_PLACEHOLDER"
        Dim keySize As Integer = 256
        Dim plainText As String

        plainText = RijndaelSimple.Decrypt(cipherText, passPhrase, saltValue, 1, initVector, keySize)
        Return plainText
    End Function

    ''' <summary>
    ''' Must use the same passphrase, salt, vector, key size and fourth argument as Encrypt. If they
    ''' differ, files written by MruSave can no longer be read back by MruLoad.
    ''' </summary>
    Private Function Decrypt(cipherText As String) As String
        Dim passPhrase As String = "PASSPHRASE_PLACEHOLDER"
        Dim saltValue As String = "SALT_PLACEHOLDER"
        Dim initVector As String = "IV_PLACEHOLDER16"
        Dim keySize As Integer = 256
        Dim plainText As String
        plainText = RijndaelSimple.Decrypt(cipherText, passPhrase, saltValue, 1, initVector, keySize)
        Return plainText
    End Function

    ''' <summary>
    ''' Runs on the serialized tree in MruSave; its result is written unchanged as the file's whole
    ''' text.
    ''' </summary>
    Private Function Encrypt(plainText As String) As String
        Dim passPhrase As String = "PASSPHRASE_PLACEHOLDER"
        Dim saltValue As String = "SALT_PLACEHOLDER"
        Dim initVector As String = "IV_PLACEHOLDER16"
        Dim keySize As Integer = 256
        Dim cipherText As String
        cipherText = RijndaelSimple.Encrypt(plainText, passPhrase, saltValue, 1, initVector, keySize)
        Return cipherText
    End Function

    ''' <summary>
    ''' Serializes the whole tree, encrypts it and overwrites the file in UTF-8, since append is
    ''' False. Each save writes the full tree, never a single changed value.
    ''' </summary>
    Private Sub MruSave(mruXPath As String)
        Dim str, enc As String
        str = mruXElem.ToString()
        enc = Encrypt(str)
        Using streamWriter As New StreamWriter(mruXPath, False, Encoding.UTF8)
            streamWriter.Write(enc)
        End Using
    End Sub

    ''' <summary>
    ''' The inverse of MruSave. There is no fallback to Decrypt0 here: text that Decrypt cannot turn
    ''' into well-formed XML makes XElement.Parse throw, and the exception leaves the constructor.
    ''' On success, mruXElem is replaced by the loaded tree.
    ''' </summary>
    Private Sub MruLoad(mruXPath As String)
        Dim str, enc As String
        Using streamReader As New StreamReader(mruXPath, Encoding.UTF8)
            enc = streamReader.ReadToEnd()
        End Using
        str = Decrypt(enc)
        mruXElem = XElement.Parse(str)
    End Sub
    ''' <summary>
    ''' Searches one level below baseDir and returns the path with the latest creation time, or an
    ''' empty string when no subfolder holds a candidate. Within one folder only the first existing
    ''' name counts, in the order mru_nic.xdat, mru_nic.dat, mru.dat. The comparison is strictly
    ''' later, so on equal times the folder enumerated first wins. For example, if folder A holds an
    ''' mru.dat created after folder B's mru_nic.xdat, A's mru.dat is returned.
    ''' </summary>
    Private Function GetTheNewestDatFilePath(baseDir As String) As String
        Dim dirInfo As IO.DirectoryInfo
        Dim topDir As New IO.DirectoryInfo(baseDir)
        Dim theDateTime As New DateTime(2000, 1, 1)
        Dim theFilePath As String = ""
        Dim newMruXPath, oldMruXPathI, oldMruXPath As String
        Dim aFileInfo As IO.FileInfo
        Dim oldFileInfoI, oldFileInfo As IO.FileInfo
        For Each dirInfo In topDir.GetDirectories
            newMruXPath = IO.Path.Combine(dirInfo.FullName, "mru_nic.xdat")
            oldMruXPathI = IO.Path.Combine(dirInfo.FullName, "mru_nic.dat")
            oldMruXPath = IO.Path.Combine(dirInfo.FullName, "mru.dat")
            If IO.File.Exists(newMruXPath) Then
                aFileInfo = New IO.FileInfo(newMruXPath)
                If aFileInfo.CreationTime.CompareTo(theDateTime) > 0 Then
                    theDateTime = aFileInfo.CreationTime
                    theFilePath = newMruXPath
                End If
            ElseIf IO.File.Exists(oldMruXPathI) Then
                oldFileInfoI = New IO.FileInfo(oldMruXPathI)
                If oldFileInfoI.CreationTime.CompareTo(theDateTime) > 0 Then
                    theDateTime = oldFileInfoI.CreationTime
                    theFilePath = oldMruXPathI
                End If
            ElseIf IO.File.Exists(oldMruXPath) Then
                oldFileInfo = New IO.FileInfo(oldMruXPath)
                If oldFileInfo.CreationTime.CompareTo(theDateTime) > 0 Then
                    theDateTime = oldFileInfo.CreationTime
                    theFilePath = oldMruXPath
                End If
            End If
        Next
        Return theFilePath
    End Function
    ''' <summary>
    ''' Goes up from the file's folder to that folder's parent, so the scan covers the folder itself
    ''' and its siblings. For base\B\mru_nic.xdat, every subfolder of base is scanned.
    ''' </summary>
    Private Function GetPrevMruXPath(mruXPath As String) As String
        Dim mruFileInfo As New IO.FileInfo(mruXPath)
        Dim tsBaseDir As String = mruFileInfo.Directory.Parent.FullName
        Return GetTheNewestDatFilePath(tsBaseDir)
    End Function
    ''' <summary>
    ''' Returns Nothing when no earlier file exists. The text is decrypted with the current vector
    ''' first. Only an XmlException from that first parse triggers the retry with Decrypt0, and any
    ''' failure in the retry propagates to the caller.
    ''' </summary>
    Private Function GetPrevMru(mruXPath As String) As XElement
        Dim str, enc As String
        Dim xelem As XElement
        Dim prevMruXPath As String = GetPrevMruXPath(mruXPath)
        Dim ex As Xml.XmlException
        If prevMruXPath = "" Then
            Return Nothing
        End If
        Using streamReader As New StreamReader(prevMruXPath, Encoding.UTF8)
            enc = streamReader.ReadToEnd()
        End Using
        str = Decrypt(enc)
        Try
            xelem = XElement.Parse(str)
        Catch ex
            str = Decrypt0(enc)
            xelem = XElement.Parse(str)
        End Try
        Return xelem
    End Function
    ''' <summary>
    ''' Collects the captions of template setups beyond the built-in ones by skipping the first
    ''' userTScnt children: 2 when MainForm.enVersion is True, 4 otherwise. With six children and
    ''' enVersion False, the captions at positions 4 and 5 are added. It throws when
    ''' ThesisTemplateSetups is missing or a collected child has no Caption attribute.
    ''' </summary>
    Private Sub RetrieveUserTScaptions(prevMru As XElement)
        Dim thesisTemplateSetupsElem As XElement
        Dim templateSetupElem As XElement
        Dim userTScnt As Integer
        If MainForm.enVersion Then
            userTScnt = 2
        Else
            userTScnt = 4
        End If
        Dim idx As Integer = 0
        thesisTemplateSetupsElem = prevMru.Element("ThesisTemplateSetups")
        For Each templateSetupElem In thesisTemplateSetupsElem.Elements
            If idx >= userTScnt Then
                userTScaptions.Add(templateSetupElem.Attribute("Caption").Value)
            End If
            idx += 1
        Next
    End Sub
    ''' <summary>
    ''' Builds the default tree used on first run. Children are matched by name during the merge,
    ''' and an earlier setting with no default here is copied as it is. Only one TemplateSetup is
    ''' created; any further ones come from the earlier file.
    ''' </summary>
    Private Sub CreateXElem4Mru()
        Dim defaultSetup As New TemplateSetup
        Dim templateSetups As XElement
        ' The setter of an element absent from this tree fails when called, unless an earlier file
        ' brought the element.
        mruXElem = New XElement("MRU", _
                                New XElement("SerialNumber", ""), _
                                New XElement("EmailTC", ""), _
                                New XElement("EmailRC", ""), _
                                New XElement("SuppressTrialNotify", False), _
                                New XElement("Miscellaneous", "1"), _
                                New XElement("FormColor", Color.FromKnownColor(KnownColor.Control).ToArgb), _
                                New XElement("FnIndent", False), _
                                New XElement("FnSepIndent", False), _
                                New XElement("NumberStyle", My.Resources.TadStrings.mruNumberStyle), _
                                New XElement("NumberRule", 0), _
                                New XElement("FnSBV", 0.0D), _
                                New XElement("FnSBU", 0), _
                                New XElement("FnSBW", "1"), _
                                New XElement("FnSBX", "1"), _
                                New XElement("NicId", ""), _
                                New XElement("RegTime", ""), _
                                New XElement("PurchPeriod", 0), _
                                New XElement("WpsVersion", False), _
                                New XElement("QuickScrollDoc", False), _
                                New XElement("CircleNum", New XElement("num", 1D), New XElement("superScript", False), New XElement("autoIncre", True), _
                                             New XElement("noNum", False), New XElement("seqField", False), New XElement("seqName", "CirNum")), _
                                New XElement("PicItems"), _
                                New XElement("RefFormatSimplified", False), _
                                New XElement("NavSelectOn", False), _
                                New XElement("LockAspectOn", False), _
                                New XElement("RSCount", 0), _
                                New XElement("PicSize", New XElement("height", 0D), New XElement("width", 0D)), _
                                New XElement("ChangePicHeight", False), _
                                New XElement("ChangePicWidth", False), _
                                New XElement("AutoChangePicSize", False), _
                                CreateXElem4ThreeLineTabSetup(New ThreeLineTable), _
                                New XElement("ParaDelSpaces", New XElement("halfWidthSpace", False), New XElement("fullWidthSpace", False), New XElement("nonBreakSpace", False)), _
                                New XElement("ParaClear", New XElement("space", 0), New XElement("emptyPara", 0), New XElement("punc", 0), New XElement("alphaNumeric", 0)), _
                                New XElement("RSHeadingNames"), _
                                New XElement("ThesisTemplateSetups", New XAttribute("CurTemplateSetupID", 0))) 'End of New XElement, the last comma is not allowed.

        'Add the default toSetup for build in template.
        templateSetups = mruXElem.Element("ThesisTemplateSetups")
        ' Sets the caption and the default footnotes through ByRef before the element is built
        ' from defaultSetup.
        InitSetupVars4DegreeThesisScience(defaultSetup)
        templateSetups.Add(CreateXElem4ThesisTemplateSetup(defaultSetup))
    End Sub
    ''' <summary>
    ''' Copies the settings of an earlier install into the freshly built default tree. Elements are
    ''' matched by name, not by position, and a singly occurring child that curXElem lacks is copied
    ''' over as it is. Every attribute of prevXElem must already exist in curXElem; otherwise the
    ''' lookup returns Nothing and the next access throws.
    ''' </summary>
    Private Sub InitMruXElemWithPrevRecur(ByRef prevXElem As XElement, ByRef curXElem As XElement)
        Dim prevXAttr As XAttribute
        Dim curXAttr As XAttribute
        Dim i As Integer
        Dim firstXElem, prevChild, curChild As XElement
        Dim prevChildList As List(Of XElement)
        Dim ex As ArgumentOutOfRangeException
        ' Attributes are copied by name. For example, an earlier ThesisTemplateSetups with
        ' CurTemplateSetupID 3 turns the default 0 into 3.
        If prevXElem.HasAttributes Then
            For Each prevXAttr In prevXElem.Attributes
                curXAttr = curXElem.Attribute(prevXAttr.Name)
                curXAttr.Value = prevXAttr.Value
            Next
        End If

        If prevXElem.HasElements Then
            prevChildList = New List(Of XElement)
            ' Only the first child's name decides the mode. If that name occurs more than once,
            ' the children are treated as a list matched by position; otherwise each child is
            ' matched on its own by name.
            firstXElem = prevXElem.Elements.ElementAt(0)
            If prevXElem.Elements(firstXElem.Name).Count > 1 Then
                i = 0
                For Each prevChild In prevXElem.Elements
                    Try
                        ' i counts every child of prevXElem, not only those with this name.
                        ' ElementAt throws ArgumentOutOfRangeException once the current element
                        ' has fewer same-named children than i + 1. Example: the default tree has
                        ' one TemplateSetup and the earlier file has three. The first is merged
                        ' into the default, and the other two land in prevChildList.
                        curChild = curXElem.Elements(prevChild.Name).ElementAt(i)
                        InitMruXElemWithPrevRecur(prevChild, curChild)
                    Catch ex
                        'This prevChild is not present in current xml file, due to user to add a v3.2.2(or v1.6.2) or more, while original version is less v3.2.2(or v1.6.2) or more.
                        'So need to add this prevChild into current xml file.
                        prevChildList.Add(prevChild)
                    End Try
                    i += 1
                Next
                ' ReplaceNodes keeps the current children named like the first child, in order,
                ' and appends the collected ones; attributes stay. In the example the result is
                ' the merged default plus the two earlier setups, three in all. An empty default
                ' PicItems facing several earlier PicItem entries ends up holding all of them this
                ' way.
                If prevChildList.Count > 0 Then
                    curXElem.ReplaceNodes(curXElem.Elements(firstXElem.Name).Concat(prevChildList))
                End If
            Else
                ' Single mode: a child missing from the current tree is added, and LINQ to XML
                ' adds a copy because the child already has a parent. A child that is present is
                ' merged recursively. A lone earlier PicItem is carried over by the add.
                For Each prevChild In prevXElem.Elements
                    curChild = curXElem.Element(prevChild.Name)
                    If IsNothing(curChild) Then curXElem.Add(prevChild) Else InitMruXElemWithPrevRecur(prevChild, curChild)
                Next
            End If
        Else
            ' Leaf case: the earlier text wins, except that a non-empty current SerialNumber is
            ' kept. In a freshly built default tree SerialNumber is empty, so the earlier value is
            ' taken.
            If curXElem.Name = "SerialNumber" Then
                If curXElem.Value = "" Then
                    curXElem.Value = prevXElem.Value
                End If
            Else
                curXElem.Value = prevXElem.Value
            End If
        End If
    End Sub
    ''' <summary>
    ''' Must run before InitMruXElem, which may add captions to this list.
    ''' </summary>
    Private Sub InitVars()
        userTScaptions = New List(Of String)
    End Sub

    ''' <summary>
    ''' An existing file at mruXPath is loaded as it is, with no merge. Otherwise the earlier file,
    ''' if any, is read, the default tree is built, the earlier values are merged over it, and the
    ''' result is saved at once, so the next start takes the load branch. CreateXElem4Mru must come
    ''' before the merge because it assigns the mruXElem that the merge writes into.
    ''' </summary>
    Private Sub InitMruXElem()
        Dim prevMru As XElement
        If IO.File.Exists(mruXPath) Then
            MruLoad(mruXPath)
        Else
            prevMru = GetPrevMru(mruXPath)
            If Not IsNothing(prevMru) Then
                RetrieveUserTScaptions(prevMru)
            End If
            CreateXElem4Mru()
            If Not IsNothing(prevMru) Then
                InitMruXElemWithPrevRecur(prevMru, mruXElem)
            End If
            MruSave(mruXPath)
        End If
    End Sub
    ''' <summary>
    ''' Sets the caption from resources and replaces thesisFootNotes with the defaults from
    ''' InitThesisFootNotes. No other member of the TemplateSetup is touched.
    ''' </summary>
    Friend Sub InitSetupVars4DegreeThesisScience(ByRef ttSetup As TemplateSetup)
        'only init the thesis footnotes, because footnotes setup is the MostFrequent setup.

        'Setup for Chinese Academic Degree Thesis, science like version.
        ttSetup.caption = My.Resources.TadStrings.mruThesisCaption

        InitThesisFootNotes(ttSetup.thesisFootNotes)
    End Sub
    ''' <summary>
    ''' Same as the science variant, except that the caption is a fixed literal rather than a
    ''' resource string.
    ''' </summary>
    Friend Sub InitSetupVars4DegreeThesisLiterature(ByRef ttSetup As TemplateSetup)
        'only init the thesis footnotes, because footnotes setup is the MostFrequent setup.

        'Setup for Chinese Academic Degree Thesis, literature like version.
        ttSetup.caption = "学位论文（文史类）"

        InitThesisFootNotes(ttSetup.thesisFootNotes)
    End Sub

    ''' <summary>
    ''' Same pattern, with the caption taken from a separate resource string.
    ''' </summary>
    Friend Sub InitSetupVars4AcademicPaper(ByRef ttSetup As TemplateSetup)
        'only init the thesis footnotes, because footnotes setup is the MostFrequent setup.

        'Setup for Chinese Academic Paper.
        ttSetup.caption = My.Resources.TadStrings.mruAcademicPaperCaption

        InitThesisFootNotes(ttSetup.thesisFootNotes)
    End Sub
    ''' <summary>
    ''' Assigns a whole new ThesisFootNotes through ByRef, so any member not listed in the
    ''' initializer gets its type default instead of keeping an earlier value. Several values come
    ''' from resource strings and follow the localized resources. CreateXElem4ThesisFootNotes writes
    ''' each member under its own element name.
    ''' </summary>
    Friend Sub InitThesisFootNotes(ByRef tfn As ThesisFootNotes)
        'Initial setup for thesis footnotes.
        tfn = New ThesisFootNotes With { _
            .fnIndent = False, _
            .fnSepIndent = False, _
            .numberStyle = My.Resources.TadStrings.mruNumberStyle, _
            .numberRule = 0, _
            .fnSBV = 0.0D, _
            .fnSBU = 0, _
            .fontName = My.Resources.TadStrings.mruFontNameEquCap, _
            .fontSizeNormal = My.Resources.TadStrings.mruNormalFontSize, _
            .superScriptNormal = True, _
            .fontSizeFootnote = My.Resources.TadStrings.mruFooterFontSize, _
            .superScriptFootnote = False, _
            .circleColor = Color.Black.ToArgb, _
            .numberColor = Color.Black.ToArgb, _
            .numberDisplay = &H58, _
            .moveRight = 0.0D, _
            .moveDown = 0.0D, _
            .shrink2Digits = 0.0D, _
            .shrink3Digits = 0.0D, _
            .shrinkCircle = 0.0D, _
            .inverse = False, _
            .largeCircle = True, _
            .longCircle = False, _
            .doubleCircle = False, _
            .fillTens = False, _
            .fillHundreds = False, _
            .boldCircle = False, _
            .boldNormal = False, _
            .superScriptLoc = 0}
    End Sub

    ''' <summary>
    ''' Sets only the caption; thesisFootNotes keeps whatever the caller's TemplateSetup already
    ''' held.
    ''' </summary>
    Friend Sub InitSetupVars4TechnicalReport(ByRef ttSetup As TemplateSetup)
        ttSetup.caption = "科技报告 GB/T 7713.3"
    End Sub
    ''' <summary>
    ''' Takes the caption from the caller, and the footnotes still start from the
    ''' InitThesisFootNotes defaults.
    ''' </summary>
    Friend Sub InitSetupVars4UserTS(ByRef ttSetup As TemplateSetup, tsCaption As String)
        ttSetup.caption = tsCaption
        InitThesisFootNotes(ttSetup.thesisFootNotes)
    End Sub
    ''' <summary>
    ''' Builds the same shape as CreateXElem4ThesisTemplateSetup, a Caption attribute plus one
    ''' ThesisFootNotes child, but with Friend access so callers in the assembly can use it.
    ''' </summary>
    Friend Function CreateXElem4LayoutExport(ByRef ttSetup As TemplateSetup) As XElement
        Return New XElement("TemplateSetup", _
                                New XAttribute("Caption", ttSetup.caption), _
                                CreateXElem4ThesisFootNotes(ttSetup.thesisFootNotes))
    End Function
    ''' <summary>
    ''' Every TemplateSetup element carries Caption, which RetrieveUserTScaptions reads and the
    ''' merge copies attributes into.
    ''' </summary>
    Private Function CreateXElem4ThesisTemplateSetup(ByRef ttSetup As TemplateSetup) As XElement
        Return New XElement("TemplateSetup", _
                                New XAttribute("Caption", ttSetup.caption), _
                                CreateXElem4ThesisFootNotes(ttSetup.thesisFootNotes))
    End Function
    ''' <summary>
    ''' Each member goes into its own child element named after it. XElemName lets one helper name
    ''' the element for different heading levels.
    ''' </summary>
    Private Function CreateXElem4StyleSetupHeading(XElemName As String, ByRef styleSetupHeading As ThesisHeadingStyle) As XElement
        With styleSetupHeading
            Return New XElement(XElemName, _
                                New XElement("StyleName", .styleName), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSize", .fontSize), _
                                New XElement("SpaceBeforeValue", .spaceBeforeValue), _
                                New XElement("SpaceAfterValue", .spaceAfterValue), _
                                New XElement("LineSpacingValue", .lineSpacingValue), _
                                New XElement("SpaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("SpaceAfterUnit", .spaceAfterUnit), _
                                New XElement("LineSpacingUnit", .lineSpacingUnit), _
                                New XElement("DispOnlySelf", .dispOnlySelf), _
                                New XElement("ModiOnlySelf", .modiOnlySelf), _
                                New XElement("NumStyle", .numStyle), _
                                New XElement("LeftModi", .leftModi), _
                                New XElement("RightModi", .rightModi), _
                                New XElement("FontBold", .fontBold), _
                                New XElement("FontItalic", .fontItalic), _
                                New XElement("FontUnderline", .fontUnderline), _
                                New XElement("Alignment", .alignment), _
                                New XElement("LeftIndentValue", .leftIndentValue), _
                                New XElement("FirstLineIndentValue", .firstLineIndentValue), _
                                New XElement("LeftIndentUnit", .leftIndentUnit), _
                                New XElement("FirstLineIndentUnit", .firstLineIndentUnit), _
                                New XElement("MosLM", .mosLM), _
                                New XElement("MosRM", .mosRM))
        End With
    End Function

    ''' <summary>
    ''' Same pattern for a table-of-contents style. It has none of the heading style's numbering,
    ''' display or modifier children.
    ''' </summary>
    Private Function CreateXElem4StyleSetupToc(XElemName As String, ByRef styleSetupToc As ThesisTocStyle) As XElement
        With styleSetupToc
            Return New XElement(XElemName, _
                                New XElement("StyleName", .styleName), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSize", .fontSize), _
                                New XElement("FontBold", .fontBold), _
                                New XElement("FontItalic", .fontItalic), _
                                New XElement("SpaceBeforeValue", .spaceBeforeValue), _
                                New XElement("SpaceAfterValue", .spaceAfterValue), _
                                New XElement("LineSpacingValue", .lineSpacingValue), _
                                New XElement("SpaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("SpaceAfterUnit", .spaceAfterUnit), _
                                New XElement("LineSpacingUnit", .lineSpacingUnit), _
                                New XElement("FontUnderline", .fontUnderline), _
                                New XElement("Alignment", .alignment), _
                                New XElement("LeftIndentValue", .leftIndentValue), _
                                New XElement("FirstLineIndentValue", .firstLineIndentValue), _
                                New XElement("LeftIndentUnit", .leftIndentUnit), _
                                New XElement("FirstLineIndentUnit", .firstLineIndentUnit))
        End With
    End Function
    ''' <summary>
    ''' The element name is fixed as NormalText, with the same kind of font, spacing and indent
    ''' children as the other styles.
    ''' </summary>
    Private Function CreateXElem4StyleSetupNormal(ByRef styleSetupNormal As ThesisNormalStyle) As XElement
        With styleSetupNormal
            Return New XElement("NormalText", _
                                New XElement("StyleName", .styleName), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSize", .fontSize), _
                                New XElement("SpaceBeforeValue", .spaceBeforeValue), _
                                New XElement("SpaceAfterValue", .spaceAfterValue), _
                                New XElement("LineSpacingValue", .lineSpacingValue), _
                                New XElement("FirstLineIndentValue", .firstLineIndentValue), _
                                New XElement("SpaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("SpaceAfterUnit", .spaceAfterUnit), _
                                New XElement("LineSpacingUnit", .lineSpacingUnit), _
                                New XElement("FirstLineIndentUnit", .firstLineIndentUnit), _
                                New XElement("FontBold", .fontBold), _
                                New XElement("FontItalic", .fontItalic), _
                                New XElement("FontUnderline", .fontUnderline), _
                                New XElement("Alignment", .alignment), _
                                New XElement("LeftIndentValue", .leftIndentValue), _
                                New XElement("LeftIndentUnit", .leftIndentUnit))
        End With
    End Function
    ''' <summary>
    ''' Adds HeaderDistValue to the common font, spacing and indent children, under the fixed name
    ''' HeaderText.
    ''' </summary>
    Private Function CreateXElem4StyleSetupHeader(ByRef styleSetupHeader As ThesisHeaderStyle) As XElement
        With styleSetupHeader
            Return New XElement("HeaderText", _
                                New XElement("StyleName", .styleName), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSize", .fontSize), _
                                New XElement("SpaceBeforeValue", .spaceBeforeValue), _
                                New XElement("SpaceAfterValue", .spaceAfterValue), _
                                New XElement("LineSpacingValue", .lineSpacingValue), _
                                New XElement("SpaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("SpaceAfterUnit", .spaceAfterUnit), _
                                New XElement("LineSpacingUnit", .lineSpacingUnit), _
                                New XElement("HeaderDistValue", .headerDistValue), _
                                New XElement("FontBold", .fontBold), _
                                New XElement("FontItalic", .fontItalic), _
                                New XElement("FontUnderline", .fontUnderline), _
                                New XElement("Alignment", .alignment), _
                                New XElement("LeftIndentValue", .leftIndentValue), _
                                New XElement("FirstLineIndentValue", .firstLineIndentValue), _
                                New XElement("LeftIndentUnit", .leftIndentUnit), _
                                New XElement("FirstLineIndentUnit", .firstLineIndentUnit))
        End With
    End Function
    ''' <summary>
    ''' The footer counterpart of the header helper, with FooterDistValue in place of
    ''' HeaderDistValue.
    ''' </summary>
    Private Function CreateXElem4StyleSetupFooter(ByRef styleSetupFooter As ThesisFooterStyle) As XElement
        With styleSetupFooter
            Return New XElement("FooterText", _
                                New XElement("StyleName", .styleName), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSize", .fontSize), _
                                New XElement("SpaceBeforeValue", .spaceBeforeValue), _
                                New XElement("SpaceAfterValue", .spaceAfterValue), _
                                New XElement("LineSpacingValue", .lineSpacingValue), _
                                New XElement("SpaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("SpaceAfterUnit", .spaceAfterUnit), _
                                New XElement("LineSpacingUnit", .lineSpacingUnit), _
                                New XElement("FooterDistValue", .footerDistValue), _
                                New XElement("FontBold", .fontBold), _
                                New XElement("FontItalic", .fontItalic), _
                                New XElement("FontUnderline", .fontUnderline), _
                                New XElement("Alignment", .alignment), _
                                New XElement("LeftIndentValue", .leftIndentValue), _
                                New XElement("FirstLineIndentValue", .firstLineIndentValue), _
                                New XElement("LeftIndentUnit", .leftIndentUnit), _
                                New XElement("FirstLineIndentUnit", .firstLineIndentUnit))
        End With
    End Function

    ''' <summary>
    ''' Same child layout as the style helpers above, under the fixed name RefsList.
    ''' </summary>
    Private Function CreateXElem4StyleSetupRefsList(ByRef styleSetupRefsList As ThesisParaStyle) As XElement
        With styleSetupRefsList
            Return New XElement("RefsList", _
                                New XElement("StyleName", .styleName), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSize", .fontSize), _
                                New XElement("SpaceBeforeValue", .spaceBeforeValue), _
                                New XElement("SpaceAfterValue", .spaceAfterValue), _
                                New XElement("LineSpacingValue", .lineSpacingValue), _
                                New XElement("SpaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("SpaceAfterUnit", .spaceAfterUnit), _
                                New XElement("LineSpacingUnit", .lineSpacingUnit), _
                                New XElement("FontBold", .fontBold), _
                                New XElement("FontItalic", .fontItalic), _
                                New XElement("FontUnderline", .fontUnderline), _
                                New XElement("Alignment", .alignment), _
                                New XElement("LeftIndentValue", .leftIndentValue), _
                                New XElement("FirstLineIndentValue", .firstLineIndentValue), _
                                New XElement("LeftIndentUnit", .leftIndentUnit), _
                                New XElement("FirstLineIndentUnit", .firstLineIndentUnit))
        End With
    End Function
    ''' <summary>
    ''' Writes only five members of the heading style, under the fixed name AppendixHead, not the
    ''' full heading layout.
    ''' </summary>
    Private Function CreateXElem4StyleSetupAppendixHead(ByRef styleSetupAppendixHead As ThesisHeadingStyle) As XElement
        With styleSetupAppendixHead
            Return New XElement("AppendixHead", _
                                New XElement("StyleName", .styleName), _
                                New XElement("NumStyleLegal", .modiOnlySelf), _
                                New XElement("NumStyle", .numStyle), _
                                New XElement("LeftModi", .leftModi), _
                                New XElement("RightModi", .rightModi))
        End With
    End Function
    ''' <summary>
    ''' Four margin values, each in its own child of Margins.
    ''' </summary>
    Private Function CreateXElem4MarginsSetup(ByRef thesisMargins As ThesisMargins) As XElement
        With thesisMargins
            Return New XElement("Margins", _
                                New XElement("MarginTop", .marginTop), _
                                New XElement("MarginBottom", .marginBottom), _
                                New XElement("MarginLeft", .marginLeft), _
                                New XElement("MarginRight", .marginRight))
        End With
    End Function
    Private Function CreateXElem4PageLayoutSetup(ByRef pageLayout As ThesisPageLayout) As XElement
        With pageLayout
            Return New XElement("PageLayout", _
                                New XElement("MirrorPage", .mirrorPage), _
                                New XElement("TopHoriLine", .topHoriLine), _
                                New XElement("BottomHoriLine", .bottomHoriLine), _
                                New XElement("TopHoriLineWidth", .topHoriLineWidth), _
                                New XElement("BottomHoriLineWidth", .bottomHoriLineWidth))
        End With
    End Function
    ''' <summary>
    ''' Groups the page-number settings into one PageNum element, one child per member.
    ''' </summary>
    Private Function CreateXElem4PageNumSetup(ByRef pageNum As ThesisPageNum) As XElement
        With pageNum
            Return New XElement("PageNum", _
                                New XElement("PageNumStyle4Fore", .pageNumStyle4Fore), _
                                New XElement("PageNumStyle4Remainder", .pageNumStyle4Remainder), _
                                New XElement("PageNumLoc", .pageNumLoc), _
                                New XElement("ContentsWithoutPage", .contentsWithoutPage))
        End With
    End Function
    ''' <summary>
    ''' One child per component flag, under TemplateComponents.
    ''' </summary>
    Private Function CreateXElem4TemplateComponentsSetup(ByRef templateComponents As ThesisTemplateComponents) As XElement
        With templateComponents
            Return New XElement("TemplateComponents", _
                                New XElement("CoverAdded", .coverAdded), _
                                New XElement("PrefaceAdded", .prefaceAdded), _
                                New XElement("AbstractChsAdded", .abstractChsAdded), _
                                New XElement("AbstractEngAdded", .abstractEngAdded), _
                                New XElement("ContentsAdded", .contentsAdded), _
                                New XElement("ChapSecAdded", .chapSecAdded), _
                                New XElement("RefsAdded", .refsAdded), _
                                New XElement("AppendixAdded", .appendixAdded))
        End With
    End Function
    Private Function CreateXElem4ChapSecSetup(ByRef chapSec As ThesisChapSec) As XElement
        With chapSec
            Return New XElement("ChapSec", _
                                New XElement("HeadingNumIncluded", .headingNumIncluded), _
                                New XElement("ChapterCount", .chapterCount), _
                                New XElement("HeadingLvl", .headingLvl), _
                                New XElement("DelBlackDot", .delBlackDot), _
                                New XElement("HeadingBold", .headingBold), _
                                New XElement("ChapAlignMiddle", .chapAlignMiddle), _
                                New XElement("ChapStartAtZero", .chapStartAtZero))
        End With
    End Function
    ''' <summary>
    ''' cpName names the element, so one shape serves CapParsForFig0, CapParsForFig1, CapParsForTab0
    ''' and CapParsForTab1. The equation variant below replaces numTrailing with leftModifier and
    ''' rightModifier.
    ''' </summary>
    Private Function CreateXElem4TCS_CapParsForFigAndTab(cpName As String, ByRef capPars As CaptionParamsForFigAndTab) As XElement
        With capPars
            Return New XElement(cpName, _
                                New XElement("lbl", .lbl), _
                                New XElement("pos", .pos), _
                                New XElement("styleName", .styleName), _
                                New XElement("fontName", .fontName), _
                                New XElement("fontSize", .fontSize), _
                                New XElement("fontBold", .fontBold), _
                                New XElement("fontItalic", .fontItalic), _
                                New XElement("chapterLevel", .chapterLevel), _
                                New XElement("sepSymbol", .sepSymbol), _
                                New XElement("notInclLbl", .notInclLbl), _
                                New XElement("lblTrailing", .lblTrailing), _
                                New XElement("numTrailing", .numTrailing), _
                                New XElement("spaceBeforeValue", .spaceBeforeValue), _
                                New XElement("spaceAfterValue", .spaceAfterValue), _
                                New XElement("lineSpacingValue", .lineSpacingValue), _
                                New XElement("spaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("spaceAfterUnit", .spaceAfterUnit), _
                                New XElement("lineSpacingUnit", .lineSpacingUnit), _
                                New XElement("fontUnderline", .fontUnderline), _
                                New XElement("alignment", .alignment), _
                                New XElement("leftIndentValue", .leftIndentValue), _
                                New XElement("firstLineIndentValue", .firstLineIndentValue), _
                                New XElement("leftIndentUnit", .leftIndentUnit), _
                                New XElement("firstLineIndentUnit", .firstLineIndentUnit))
        End With
    End Function
    Private Function CreateXElem4TCS_CapParsForEqu(cpName As String, ByRef capPars As CaptionParamsForEqu) As XElement
        With capPars
            Return New XElement(cpName, _
                                New XElement("lbl", .lbl), _
                                New XElement("pos", .pos), _
                                New XElement("styleName", .styleName), _
                                New XElement("fontName", .fontName), _
                                New XElement("fontSize", .fontSize), _
                                New XElement("fontBold", .fontBold), _
                                New XElement("fontItalic", .fontItalic), _
                                New XElement("chapterLevel", .chapterLevel), _
                                New XElement("sepSymbol", .sepSymbol), _
                                New XElement("notInclLbl", .notInclLbl), _
                                New XElement("lblTrailing", .lblTrailing), _
                                New XElement("leftModifier", .leftModifier), _
                                New XElement("rightModifier", .rightModifier), _
                                New XElement("spaceBeforeValue", .spaceBeforeValue), _
                                New XElement("spaceAfterValue", .spaceAfterValue), _
                                New XElement("lineSpacingValue", .lineSpacingValue), _
                                New XElement("spaceBeforeUnit", .spaceBeforeUnit), _
                                New XElement("spaceAfterUnit", .spaceAfterUnit), _
                                New XElement("lineSpacingUnit", .lineSpacingUnit), _
                                New XElement("fontUnderline", .fontUnderline), _
                                New XElement("alignment", .alignment), _
                                New XElement("leftIndentValue", .leftIndentValue), _
                                New XElement("firstLineIndentValue", .firstLineIndentValue), _
                                New XElement("leftIndentUnit", .leftIndentUnit), _
                                New XElement("firstLineIndentUnit", .firstLineIndentUnit))
        End With
    End Function
    ''' <summary>
    ''' Three children per bilingual setting, named by cpName: BilinForFig or BilinForTab.
    ''' </summary>
    Private Function CreateXElem4TCS_BilinForFigAndTab(cpName As String, ByRef bilin As BilinForFigAndTab) As XElement
        With bilin
            Return New XElement(cpName, _
                                New XElement("isBilin", .isBilin), _
                                New XElement("idxLbl1", .idxLbl1), _
                                New XElement("delSpace", .delSpace))
        End With
    End Function
    ''' <summary>
    ''' Reads indices 0 and 1 of capParsForFig and capParsForTab, so both arrays need at least two
    ''' entries, or IndexOutOfRangeException follows. CapParsForFigCur and CapParsForTabCur are
    ''' stored as plain values beside the two parameter sets.
    ''' </summary>
    Private Function CreateXElem4ThesisCaptionSetup(ByRef thesisCaption As ThesisCaption) As XElement
        With thesisCaption
            Return New XElement("ThesisCaption", _
                                New XElement("CapParsForFigCur", .capParsForFigCur), _
                                New XElement("CapParsForTabCur", .capParsForTabCur), _
                                New XElement("AutoCaption", .autoCaption), _
                                New XElement("ChapNumLegal", .chapNumLegal), _
                                New XElement("AutoCapLvl", .autoCapLvl), _
                                New XElement("AutoCapUpdate", .autoCapUpdate), _
                                CreateXElem4TCS_CapParsForFigAndTab("CapParsForFig0", .capParsForFig(0)), _
                                CreateXElem4TCS_CapParsForFigAndTab("CapParsForFig1", .capParsForFig(1)), _
                                CreateXElem4TCS_CapParsForFigAndTab("CapParsForTab0", .capParsForTab(0)), _
                                CreateXElem4TCS_CapParsForFigAndTab("CapParsForTab1", .capParsForTab(1)), _
                                CreateXElem4TCS_CapParsForEqu("CapParsForEqu", .capParsForEqu), _
                                CreateXElem4TCS_BilinForFigAndTab("BilinForFig", .bilinForFig), _
                                CreateXElem4TCS_BilinForFigAndTab("BilinForTab", .bilinForTab))
        End With
    End Function
    ''' <summary>
    ''' Used for every TemplateSetup written to the tree, and the merge matches these element names.
    ''' Renaming one means an earlier file's value under the old name is added beside the new
    ''' default instead of replacing it.
    ''' </summary>
    Private Function CreateXElem4ThesisFootNotes(ByRef tfn As ThesisFootNotes) As XElement
        With tfn
            Return New XElement("ThesisFootNotes", _
                                New XElement("FnIndent", .fnIndent), _
                                New XElement("FnSepIndent", .fnSepIndent), _
                                New XElement("NumberStyle", .numberStyle), _
                                New XElement("NumberRule", .numberRule), _
                                New XElement("FnSBV", .fnSBV), _
                                New XElement("FnSBU", .fnSBU), _
                                New XElement("FontName", .fontName), _
                                New XElement("FontSizeNormal", .fontSizeNormal), _
                                New XElement("SuperScriptNormal", .superScriptNormal), _
                                New XElement("FontSizeFootnote", .fontSizeFootnote), _
                                New XElement("SuperScriptFootnote", .superScriptFootnote), _
                                New XElement("CircleColor", .circleColor), _
                                New XElement("NumberColor", .numberColor), _
                                New XElement("NumberDisplay", .numberDisplay), _
                                New XElement("MoveRight", .moveRight), _
                                New XElement("MoveDown", .moveDown), _
                                New XElement("Shrink2Digits", .shrink2Digits), _
                                New XElement("Shrink3Digits", .shrink3Digits), _
                                New XElement("ShrinkCircle", .shrinkCircle), _
                                New XElement("Inverse", .inverse), _
                                New XElement("LargeCircle", .largeCircle), _
                                New XElement("LongCircle", .longCircle), _
                                New XElement("DoubleCircle", .doubleCircle), _
                                New XElement("FillTens", .fillTens), _
                                New XElement("FillHundreds", .fillHundreds), _
                                New XElement("BoldCircle", .boldCircle), _
                                New XElement("BoldNormal", .boldNormal), _
                                New XElement("SuperScriptLoc", .superScriptLoc))
        End With
    End Function
    ''' <summary>
    ''' One child per cross-reference setting, under ThesisCrossRefs.
    ''' </summary>
    Private Function CreateXElem4ThesisCrossRefs(ByRef tcr As ThesisCrossRefs) As XElement
        With tcr
            Return New XElement("ThesisCrossRefs", _
                                New XElement("AutoInsertRef", .autoInsertRef), _
                                New XElement("FormatSettings", .formatSettings), _
                                New XElement("FigCapCRheadText", .figCapCRheadText), _
                                New XElement("FigCapCRendText", .figCapCRendText), _
                                New XElement("TabCapCRheadText", .tabCapCRheadText), _
                                New XElement("TabCapCRendText", .tabCapCRendText), _
                                New XElement("EquCapCRheadText", .equCapCRheadText), _
                                New XElement("EquCapCRendText", .equCapCRendText))
        End With
    End Function
    ''' <summary>
    ''' Four reference settings, each in its own child of ThesisRefs.
    ''' </summary>
    Private Function CreateXElem4ThesisRefs(ByRef tr As ThesisRefs) As XElement
        With tr
            Return New XElement("ThesisRefs", _
                                New XElement("RefStyleNormal", .refStyleNormal), _
                                New XElement("RefListPara", .refListPara), _
                                New XElement("AutoMergeConsecRefs", .autoMergeConsecRefs), _
                                New XElement("AutoPopRefTypeOptions", .autoPopRefTypeOptions))
        End With
    End Function
    ''' <summary>
    ''' CreateXElem4Mru passes a New ThreeLineTable here, so the default values are that type's
    ''' initial member values.
    ''' </summary>
    Private Function CreateXElem4ThreeLineTabSetup(ByRef threeLineTab As ThreeLineTable) As XElement
        With threeLineTab
            Return New XElement("ThreeLineTab", _
                                New XElement("rowCnt", .rowCnt), _
                                New XElement("colCnt", .colCnt), _
                                New XElement("thinRowNum", .thinRowNum), _
                                New XElement("thinWidth", .thinWidth), _
                                New XElement("thickWidth", .thickWidth))
        End With
    End Function
    ''' <summary>
    ''' Replaces listSCkeys with a new list, so earlier shortcut entries are dropped. Each entry is
    ''' a three-string array that CreateXElem4SCkeysList reads as command name, key text and repeat
    ''' text; here every key text is {} and every repeat is 1. The five-, four- and three-planet
    ''' versions differ only in name and in how many of the first commands they list.
    ''' </summary>
    Friend Sub InitSetupVars4SixPlanetsWheel(ByRef pwSetup As PlanetWheelSetup)
        With pwSetup
            .wheelTypeName = My.Resources.TadStrings.mruPW6
            .planetSize = 33
            .planetOrient = 0
            .orbitSize = 95
            .planetColor = Color.Blue.ToArgb
            .orbitColor = Color.Blue.ToArgb
            .showLetter = True
            .showOrbit = True
            .listSCkeys = New List(Of String())
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand1, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand2, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand3, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand4, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand5, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand6, "{}", "1"})
        End With
    End Sub
    Friend Sub InitSetupVars4FivePlanetsWheel(ByRef pwSetup As PlanetWheelSetup)
        With pwSetup
            .wheelTypeName = My.Resources.TadStrings.mruPW5
            .planetSize = 33
            .planetOrient = 0
            .orbitSize = 95
            .planetColor = Color.Blue.ToArgb
            .orbitColor = Color.Blue.ToArgb
            .showLetter = True
            .showOrbit = True
            .listSCkeys = New List(Of String())
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand1, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand2, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand3, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand4, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand5, "{}", "1"})
        End With
    End Sub
    Friend Sub InitSetupVars4FourPlanetsWheel(ByRef pwSetup As PlanetWheelSetup)
        With pwSetup
            .wheelTypeName = My.Resources.TadStrings.mruPW4
            .planetSize = 33
            .planetOrient = 0
            .orbitSize = 95
            .planetColor = Color.Blue.ToArgb
            .orbitColor = Color.Blue.ToArgb
            .showLetter = True
            .showOrbit = True
            .listSCkeys = New List(Of String())
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand1, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand2, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand3, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand4, "{}", "1"})
        End With
    End Sub
    Friend Sub InitSetupVars4ThreePlanetsWheel(ByRef pwSetup As PlanetWheelSetup)
        With pwSetup
            .wheelTypeName = My.Resources.TadStrings.mruPW3
            .planetSize = 33
            .planetOrient = 0
            .orbitSize = 95
            .planetColor = Color.Blue.ToArgb
            .orbitColor = Color.Blue.ToArgb
            .showLetter = True
            .showOrbit = True
            .listSCkeys = New List(Of String())
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand1, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand2, "{}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommand3, "{}", "1"})
        End With
    End Sub
    ''' <summary>
    ''' Unlike the other wheels, its two entries carry real key text, {Ctrl+C} and {Ctrl+V}, with
    ''' copy and paste command names from resources.
    ''' </summary>
    Friend Sub InitSetupVars4TwoPlanetsWheel(ByRef pwSetup As PlanetWheelSetup)
        With pwSetup
            .wheelTypeName = My.Resources.TadStrings.mruPW2
            .planetSize = 33
            .planetOrient = 0
            .orbitSize = 95
            .planetColor = Color.Blue.ToArgb
            .orbitColor = Color.Blue.ToArgb
            .showLetter = True
            .showOrbit = True
            .listSCkeys = New List(Of String())
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommandCopy, "{Ctrl+C}", "1"})
            .listSCkeys.Add(New String() {My.Resources.TadStrings.mruCommandPaste, "{Ctrl+V}", "1"})
        End With
    End Sub
    ''' <summary>
    ''' The wheel name is stored as an attribute rather than a child, and the whole shortcut list
    ''' goes into one SCkeysList child.
    ''' </summary>
    Private Function CreateXElem4PlanetWheelSetup(ByRef pwSetup As PlanetWheelSetup) As XElement
        With pwSetup
            Return New XElement("PlanetWheelSetup", New XAttribute("WheelTypeName", .wheelTypeName), _
                                New XElement("PlanetSize", .planetSize), _
                                New XElement("PlanetOrient", .planetOrient), _
                                New XElement("OrbitSize", .orbitSize), _
                                New XElement("PlanetColor", .planetColor), _
                                New XElement("OrbitColor", .orbitColor), _
                                New XElement("ShowLetter", .showLetter), _
                                New XElement("ShowOrbit", .showOrbit), _
                                CreateXElem4SCkeysList(.listSCkeys))
        End With
    End Function
    ''' <summary>
    ''' Builds one Item per array, reading indices 0 to 2, so a shorter array throws
    ''' IndexOutOfRangeException; an empty list gives an empty SCkeysList. It is declared As Object,
    ''' but the value returned is the XElement.
    ''' </summary>
    Private Function CreateXElem4SCkeysList(ByRef listSCkeys As List(Of String())) As Object
        Dim SCkeys As XElement = New XElement("SCkeysList")
        Dim commandSCkeys As String()
        For Each commandSCkeys In listSCkeys
            With SCkeys
                .Add(New XElement("Item", _
                                  New XElement("CommandName", commandSCkeys(0)), _
                                  New XElement("CommandSCkeys", commandSCkeys(1)), _
                                  New XElement("CommandSCrepeat", commandSCkeys(2))))
            End With
        Next
        Return SCkeys
    End Function
    ''' <summary>
    ''' Fills the queue in document order, so the first PicItem becomes the oldest entry, matching
    ''' how UpdateMruXmlFile writes them. Visual Basic converts the element text to Integer, so
    ''' non-numeric text throws. A PicItem with no Name attribute gives Nothing from the axis, and
    ''' ToString then throws.
    ''' </summary>
    Private Sub PopulateMruQue()
        Dim node As XElement
        Dim vp As ValuePair
        For Each node In mruXElem.Descendants("PicItem")
            vp = New ValuePair
            vp.Name = node.@Name.ToString()
            vp.State = node.Value
            mruQue.Enqueue(vp)
        Next
    End Sub

    ''' <summary>
    ''' Compares only enabled drop-down entries, so a disabled slot is ignored whatever its text.
    ''' String.Equals is case-sensitive and ordinal, so two names that differ only in letter case
    ''' count as different.
    ''' </summary>
    Private Function CheckForUniqueItem(newFileName As String, mnuItem As ToolStripMenuItem) As Boolean
        Dim mi As ToolStripMenuItem
        Dim uniqueItem As Boolean = True
        For Each mi In mnuItem.DropDown.Items
            If mi.Enabled Then
                If mi.Text.Equals(newFileName) Then
                    uniqueItem = False
                End If
            End If
        Next
        Return uniqueItem
    End Function

    ''' <summary>
    ''' One recent-file entry. Name is the text shown in its menu slot, and State is 1 for the entry
    ''' AddMenuItems added last and 0 for the others. State is saved as the PicItem text.
    ''' </summary>
    Public Class ValuePair
        Public Name As String
        Public State As Integer
    End Class

    ''' <summary>
    ''' The front of the queue is the oldest entry. Its order is the slot order AddMenuItems writes
    ''' and the PicItem order that gets saved.
    ''' </summary>
    Public Property mruQue As Queue(Of ValuePair)
    ''' <summary>
    ''' The root MRU element that holds every setting; the Update methods edit it, and MruSave
    ''' writes all of it.
    ''' </summary>
    Public Property mruXElem As XElement
    ''' <summary>
    ''' Path of the encrypted settings file. When it is missing, earlier files are searched in the
    ''' subfolders of its folder's parent.
    ''' </summary>
    Private mruXPath As String
    ''' <summary>
    ''' Capacity of the queue and the number of menu slots AddMenuItems uses.
    ''' </summary>
    Private mruCount As Integer
    ''' <summary>
    ''' Captions of non-built-in template setups taken from an earlier file during the first build.
    ''' The list stays empty when the file already existed or no earlier file was found.
    ''' </summary>
    Private userTScaptions As List(Of String)

End Class
