Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports SolidWorksTools
Imports SolidWorksTools.File
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports Microsoft.Win32.Registry

<Guid("15ea31dc-d045-46e2-9320-f1cebcfbe527"), _
 ComVisible(True), _
 SwAddinAttribute(Description:="GalviRix description", _
                  Title:="GalviRix", _
                  LoadAtStartup:=True)> _
Partial Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin
    ''' <summary>
    ''' Set by the last save handler: 1 for a JT save, 2 for a PLMXML save. SW_to_JT adds
    ''' plmxml_only to the converter command only when it is 2.
    ''' </summary>
    Public Shared fileOp As Long = 0
    ''' <summary>
    ''' Path passed from the file callbacks to the converters. For saves it is the cleaned output
    ''' path, and for opens it is the input path.
    ''' </summary>
    Public Shared saveFileName As String
    ''' <summary>
    ''' Set each time an options page is shown. PMPHandler.OnClose writes the chosen configuration
    ''' to this path.
    ''' </summary>
    Public Shared configFileName As String
    Private WithEvents iSwApp As SldWorks
    Public Shared configArr() As String
    ''' <summary>
    ''' Full path of cad_run.cmd, worked out in ConnectToSW. All three converters refuse to run
    ''' while it is empty.
    ''' </summary>
    Public Shared cad_run_cmd As String
    ''' <summary>
    ''' Folder that holds cad_run.cmd, ending in a separator. It is the converter's working
    ''' directory.
    ''' </summary>
    Public Shared ts_inst_bin As String
    ''' <summary>
    ''' Passed with -c to the SW-&gt;JT conversion. Empty means the option is left off.
    ''' </summary>
    Public Shared sw_jt_CurrentConfiguration As String = ""
    ''' <summary>
    ''' Passed with -c to both JT-&gt;SW and PLMXML-&gt;SW conversions. Empty means the option is
    ''' left off.
    ''' </summary>
    Public Shared jt_sw_CurrentConfiguration As String = ""
    ''' <summary>
    ''' Parallel lists: the same index gives a configuration name and its description, and the
    ''' options page lists the names in this order.
    ''' </summary>
    Public Shared configNameArr As New List(Of String)()
    Public Shared configDescArr As New List(Of String)()
    ''' <summary>
    ''' SolidWorks application object
    ''' </summary>
    Public ReadOnly Property SwApp() As SldWorks
        Get
            Return iSwApp
        End Get
    End Property

    Private iCmdMgr As ICommandManager
    ''' <summary>
    ''' Command Manager object
    ''' </summary>
    Public ReadOnly Property CmdMgr() As ICommandManager
        Get
            Return iCmdMgr
        End Get
    End Property

    Private addinID As Integer
    ''' <summary>
    ''' Maps each open ModelDoc2 to the DocumentEventHandler attached to it. It is checked before
    ''' attaching, so a document gets at most one handler.
    ''' </summary>
    Private openDocs As Hashtable
    ''' <summary>
    ''' Open documents table
    ''' </summary>
    Public ReadOnly Property OpenDocumentsTable() As Hashtable
        Get
            Return openDocs
        End Get
    End Property
    ''' <summary>
    ''' IDs of the command group and its two items. AddCommandMgr compares the item IDs with those
    ''' stored in the registry to decide whether the saved UI is kept.
    ''' </summary>
    Public Const mainCmdGroupID As Integer = 0
    Public Const mainItemID1 As Integer = 0
    Public Const mainItemID2 As Integer = 1
    ''' <summary>
    ''' Set in ConnectToSW from TS_DEBUG. When true, paths, command lines and exit codes are shown
    ''' to the user.
    ''' </summary>
    Public Shared debug As Boolean
    ''' <summary>
    ''' True while the SW-&gt;JT page is shown and false for JT-&gt;SW. PMPHandler.OnClose uses it
    ''' to pick which current configuration to update.
    ''' </summary>
    Public Shared sw_jt As Boolean
    Private SwEventPtr As SldWorks
    Private iBmp As BitmapHandler
    Private ppage As UserPMPage

#Region "SolidWorks Registration"
    ''' <summary>
    ''' Runs at COM registration. It writes the add-in key under HKLM (default value 0, plus the
    ''' attribute's Description and Title) and the HKCU startup key, whose default DWORD is the
    ''' attribute's LoadAtStartup flag.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        ' Get Custom Attribute: SwAddinAttribute
        Dim attributes() As Object
        Dim SWattr As SwAddinAttribute = Nothing

        attributes = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))

        ' Without the attribute SWattr stays Nothing, and the first SetValue that reads it raises
        ' the NullReferenceException reported below.
        If attributes.Length > 0 Then
            SWattr = DirectCast(attributes(0), SwAddinAttribute)
        End If
        Try
            Dim hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim hkcu As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

            ' Both keys are named by the class GUID in braces, the same names UnregisterFunction
            ' deletes.
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            Dim addinkey As Microsoft.Win32.RegistryKey = hklm.CreateSubKey(keyname)
            addinkey.SetValue(Nothing, 0)
            addinkey.SetValue("Description", SWattr.Description)
            addinkey.SetValue("Title", SWattr.Title)

            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            hkcu.CreateSubKey(keyname).SetValue(Nothing, SWattr.LoadAtStartup, Microsoft.Win32.RegistryValueKind.DWord)
        Catch nl As System.NullReferenceException
            Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " & nl.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" & nl.Message)
        Catch e As System.Exception
            Console.WriteLine("There was a problem registering this dll: " & e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs at COM unregistration and deletes the two keys RegisterFunction created. Any failure is
    ''' reported to the user and not rethrown.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Try
            Dim hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim hkcu As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser

            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            hklm.DeleteSubKey(keyname)

            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            hkcu.DeleteSubKey(keyname)
        Catch nl As System.NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " & nl.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" & nl.Message)
        Catch e As System.Exception
            Console.WriteLine("There was a problem unregistering this dll: " & e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: " & e.Message)
        End Try
    End Sub
#End Region

#Region "Class Events"
    ''' <summary>
    ''' The SldWorks swPublished interface
    ''' </summary>
    ''' <param name="ThisSW">The SolidWorks application</param>
    ''' <param name="Cookie">The add-in identifier</param>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW
        ' Called by SolidWorks when the add-in loads. It stores the application and cookie,
        ' registers the file callbacks, builds the commands, attaches event handlers, locates
        ' cad_run.cmd and finally creates the options page.
        iSwApp = CType(ThisSW, SldWorks)
        addinID = Cookie
        debug = False
        ' An unset variable comes back as Nothing, which VB's = treats as equal to "", so only a
        ' non-empty TS_DEBUG turns debug on.
        If Environment.GetEnvironmentVariable("TS_DEBUG") <> "" Then
            debug = True
        End If
        'Setup callbacks
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)
        ' JT save is offered for parts and assemblies, PLMXML save only for assemblies. Each item
        ' names the public method of this object that SolidWorks calls with the chosen file name,
        ' as set up by SetAddinCallbackInfo above.
        iSwApp.AddFileSaveAsItem2(addinID, "JT_FileSave", "JT file (*.jt)", "jt", swDocumentTypes_e.swDocPART)
        iSwApp.AddFileSaveAsItem2(addinID, "JT_FileSave", "JT file (*.jt)", "jt", swDocumentTypes_e.swDocASSEMBLY)
        iSwApp.AddFileSaveAsItem2(addinID, "PLMXML_FileSave", "PLMXML file (*.plmxml)", "plmxml", swDocumentTypes_e.swDocASSEMBLY)
        iSwApp.AddFileOpenItem3(addinID, "PLMXML_FileOpen", "PLMXML file (*.plmxml)", "plmxml", "", "")
        iSwApp.AddFileOpenItem3(addinID, "JT_FileOpen", "JT file (*.jt)", "jt", "", "")

        ' iCmdMgr must be set before AddCommandMgr, which uses it throughout.
        iCmdMgr = iSwApp.GetCommandManager(Cookie)
        AddCommandMgr()

        SwEventPtr = iSwApp

        'Setup the Document Manager
        openDocs = New Hashtable()
        AttachEventHandlers()

        cad_run_cmd = ""
        ' Locates cad_run.cmd from the add-in's own file. CodeBase is a file URI, so it is turned
        ' into a path, unescaped (for example %20 to a space) and normalized.
        Dim ts_inst As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        ts_inst = New Uri(ts_inst).AbsolutePath
        ts_inst = System.Uri.UnescapeDataString(ts_inst)
        ts_inst = System.IO.Path.GetFullPath(ts_inst)
        If ts_inst = "" Then
            iSwApp.SendMsgToUser("TS_INST not defined")
        Else
            ' Example: for C:\T\bin\x.dll, ts_inst_bin becomes C:\T\bin\ and ts_inst steps up one
            ' folder to C:\T\. Here ts_inst is used only in the debug message.
            Dim indx As Integer = InStrRev(ts_inst, System.IO.Path.DirectorySeparatorChar)
            ts_inst_bin = Left(ts_inst, indx)
            ts_inst = Left(ts_inst, indx - 1)
            indx = InStrRev(ts_inst, System.IO.Path.DirectorySeparatorChar)
            ts_inst = Left(ts_inst, indx)
            If debug Then
                iSwApp.SendMsgToUser("ts_inst: [" & ts_inst & "]")
            End If
            cad_run_cmd = ts_inst_bin
            cad_run_cmd += "cad_run.cmd"
            Dim bReturn As Boolean = System.IO.File.Exists(cad_run_cmd)
            ' Fallback when the script is not beside the DLL: TS_INST\bin\ is used, and this path
            ' is not checked for existence. Example: TS_INST=D:\T gets a trailing backslash and
            ' gives D:\T\bin\cad_run.cmd.
            If (Not bReturn) Then
                Dim strValue = Environment.GetEnvironmentVariable("TS_INST")
                If (strValue = "") Then
                    iSwApp.SendMsgToUser("TS_INST not defined")
                Else
                    Dim valueLen = Len(strValue)
                    Dim sign = InStrRev(strValue, "\")
                    ' InStrRev gives the position of the last backslash. That equals the length
                    ' only when the value already ends with one.
                    If (valueLen <> sign) Then
                        strValue += "\"
                    End If
                    ts_inst_bin = strValue & "bin\"
                    cad_run_cmd = ts_inst_bin
                    cad_run_cmd += "cad_run.cmd"
                End If
            End If
            If debug Then
                iSwApp.SendMsgToUser("cad_run.cmd [ " & cad_run_cmd & " ]")
            End If
        End If

        ' Created last, after the commands that show the page exist.
        AddPMP()
        Return True
    End Function

    ''' <summary>
    ''' The SldWorks swPublished interface
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW
        'Remove callbacks
        iSwApp.RemoveFileSaveAsItem2(addinID, "JT_FileSave", "JT file (*.jt)", "jt", swDocumentTypes_e.swDocPART)
        ' Each removal uses the same name, description, extension and document type as the
        ' matching registration in ConnectToSW.
        iSwApp.RemoveFileSaveAsItem2(addinID, "JT_FileSave", "JT file (*.jt)", "jt", swDocumentTypes_e.swDocASSEMBLY)
        iSwApp.RemoveFileSaveAsItem2(addinID, "PLMXML_FileSave", "PLMXML file (*.plmxml)", "plmxml", swDocumentTypes_e.swDocASSEMBLY)
        iSwApp.RemoveFileOpenItem2(addinID, "PLMXML_FileOpen", "PLMXML file (*.plmxml)", "plmxml")
        iSwApp.RemoveFileOpenItem2(addinID, "JT_FileOpen", "JT file (*.jt)", "jt")
        ' Commands, page and event handlers are torn down before the COM references they use are
        ' released below.
        RemoveCommandMgr()
        RemovePMP()
        DetachEventHandlers()

        ' ReleaseComObject drops the runtime wrapper now rather than at a later collection, and
        ' the fields are cleared so nothing reaches the released objects.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(iCmdMgr)
        iCmdMgr = Nothing
        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        iSwApp = Nothing
        'The addin _must_ call GC.Collect() here in order to retrieve all managed code pointers 
        GC.Collect()
        ' Collect, wait, collect again: the first pass queues finalizers, waiting runs them, and
        ' the second pass frees what those finalizers let go.
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Return True
    End Function

    ''' <summary>
    ''' Save As callback for JT. It cuts the name SolidWorks passes down to a path ending in .jt,
    ''' stores it with fileOp 1, and converts the active document.
    ''' </summary>
    Public Sub JT_FileSave(ByVal sFileName As String)

        Dim sFileExt As String = "jt"
        Dim sFileExtPos As Long
        Dim i As Long
        Dim iStartPos As Integer
        Dim sTmp As String
        Dim lCount As Long

        Dim sFileExtWithDot As String
        sFileExtWithDot = "." + sFileExt

        'clean the file name:
        sFileName = Trim(Left(sFileName, Len(sFileName) - 1))
        ' Together with the line above, this removes the last character and then as many
        ' characters as the extension has (two for jt), trimming spaces after each cut.
        sFileName = Trim(Left(sFileName, Len(sFileName) - Len(sFileExt)))

        sFileExtPos = 0
        iStartPos = 1
        sTmp = ""

        'Count how many times sFileExt array occur in sFileName:
        Do
            sFileExtPos = InStr(iStartPos, sTmp, LCase(sFileExtWithDot), CompareMethod.Text)
            If sFileExtPos > 0 Then
                i = i + 1
                iStartPos = sFileExtPos + Len(sFileExtWithDot)
            End If
        Loop Until sFileExtPos <= 0

        'Get the last occurancy of array in the file name
        lCount = i \ 2
        'A trick to find the last occurance of a chair in a string:
        sTmp = LCase(sFileName)
        ' Scans backwards from the end (start -1) for .jt. Each hit lowers lCount and moves the
        ' start to just before the hit, and the loop stops when nothing is found or lCount drops
        ' below zero.
        iStartPos = -1
        Do
            sFileExtPos = InStrRev(sTmp, LCase((sFileExtWithDot)), iStartPos, CompareMethod.Text)
            If sFileExtPos > 0 Then
                lCount = lCount - 1
                iStartPos = sFileExtPos - 1
            End If
        Loop Until (sFileExtPos <= 0) Or (lCount < 0)
        ' Keeps everything before the found .jt and appends .jt again. Example: C:\m\p.jt.jtX
        ' loses X and then jt, giving C:\m\p.jt.; the last .jt is at 7, iStartPos becomes 6, and
        ' the result is C:\m\p.jt.
        sFileName = Left(sFileName, iStartPos) + sFileExtWithDot
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin JT_FileSave sFileName " & sFileName)
        End If
        ' saveFileName and fileOp are read by SW_to_JT, so they must be set before the call.
        saveFileName = sFileName
        fileOp = 1
        SW_to_JT()
    End Sub

    ''' <summary>
    ''' Same cleanup as JT_FileSave, using the six-character plmxml extension. It sets fileOp 2 so
    ''' SW_to_JT asks the converter for plmxml_only.
    ''' </summary>
    Public Sub PLMXML_FileSave(ByVal sFileName As String)
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin PLMXML_FileSave")
        End If
        Dim sFileExt As String = "plmxml"
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin PLMXML_FileSave sFileName " & sFileName)
        End If
        Dim sFileExtPos As Long
        Dim i As Long
        Dim iStartPos As Integer
        Dim sTmp As String
        Dim lCount As Long

        Dim sFileExtWithDot As String
        sFileExtWithDot = "." + sFileExt

        'clean the file name:
        sFileName = Trim(Left(sFileName, Len(sFileName) - 1))
        ' Example: C:\m\a.plmxml.plmxmlX becomes C:\m\a.plmxml. here, and the backward search
        ' below turns it into C:\m\a.plmxml.
        sFileName = Trim(Left(sFileName, Len(sFileName) - Len(sFileExt)))
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin PLMXML_FileSave sFileName " & sFileName)
        End If

        sFileExtPos = 0
        iStartPos = 1
        sTmp = ""

        'Count how many times sFileExt array occur in sFileName:
        Do
            sFileExtPos = InStr(iStartPos, sTmp, LCase(sFileExtWithDot), CompareMethod.Text)
            If sFileExtPos > 0 Then
                i = i + 1
                iStartPos = sFileExtPos + Len(sFileExtWithDot)
            End If
        Loop Until sFileExtPos <= 0
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin PLMXML_FileSave sFileName " & sFileName)
        End If

        'Get the last occurancy of array in the file name
        lCount = i \ 2
        'A trick to find the last occurance of a chair in a string:
        sTmp = LCase(sFileName)
        iStartPos = -1
        Do
            sFileExtPos = InStrRev(sTmp, LCase((sFileExtWithDot)), iStartPos, CompareMethod.Text)
            If sFileExtPos > 0 Then
                lCount = lCount - 1
                iStartPos = sFileExtPos - 1
            End If
        Loop Until (sFileExtPos <= 0) Or (lCount < 0)
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin PLMXML_FileSave sFileName " & sFileName)
        End If

        sFileName = Left(sFileName, iStartPos) + sFileExtWithDot
        If (debug) Then
            iSwApp.SendMsgToUser("SwAddin PLMXML_FileSave sFileName " & sFileName)
        End If

        saveFileName = sFileName
        fileOp = 2
        SW_to_JT()
    End Sub

    ''' <summary>
    ''' Open callback: drops the last two characters of the name SolidWorks passes and converts that
    ''' path into an assembly.
    ''' </summary>
    Public Sub JT_FileOpen(ByVal sFileName As String)
        saveFileName = Left(sFileName, sFileName.Length - 2)
        JT_to_SW()
    End Sub

    ''' <summary>
    ''' Same trimming as JT_FileOpen. PLMXML_to_SW differs in how it names the output and in closing
    ''' documents before opening it.
    ''' </summary>
    Public Sub PLMXML_FileOpen(ByVal sFileName As String)
        saveFileName = Left(sFileName, sFileName.Length - 2)
        PLMXML_to_SW()
    End Sub

    ''' <summary>
    ''' Add the Add-in to the SolidWorks menu
    ''' </summary>
    Public Sub AddCommandMgr()
        ' Created once and kept; RemoveCommandMgr disposes it.
        If iBmp Is Nothing Then
            iBmp = New BitmapHandler()
        End If
        Dim thisAssembly As System.Reflection.Assembly
        Dim cmdGroup As ICommandGroup

        Dim docTypes() As Integer = New Integer() {swDocumentTypes_e.swDocASSEMBLY, swDocumentTypes_e.swDocDRAWING, swDocumentTypes_e.swDocPART}

        Dim cmdGroupErr As Integer = 0
        Dim ignorePrevious As Boolean = False
        Dim bRet As Boolean = False
        Dim id1 As Object = Nothing

        Dim title As String = "Fabrikam SW<->JT"
        Dim toolTip As String = "Fabrikam SW<->JT"

        thisAssembly = System.Reflection.Assembly.GetAssembly(Me.[GetType]())

        Dim cmdID As Integer = mainCmdGroupID

        ' Fetches the item IDs SolidWorks stored for this group in a previous session. bRet is
        ' false when none are stored.
        bRet = iCmdMgr.GetGroupDataFromRegistry(mainCmdGroupID, id1)

        Dim addinIDs() As Integer = New Integer() {mainItemID1, mainItemID2}

        ' If the stored IDs differ from the current ones (order ignored), ignorePrevious makes
        ' SolidWorks discard the saved group layout.
        If bRet AndAlso Not CompareIDs(DirectCast(id1, Integer()), addinIDs) Then
            ignorePrevious = True
        End If

        cmdGroup = iCmdMgr.CreateCommandGroup2(cmdID, title, toolTip, "", -1, ignorePrevious, cmdGroupErr)

        ' If either is Nothing, loading stops with an exception.
        If cmdGroup Is Nothing Or thisAssembly Is Nothing Then
            Throw New NullReferenceException()
        End If
        ' Icon strips come from embedded resources that BitmapHandler turns into files whose paths
        ' the group takes.
        cmdGroup.LargeIconList = iBmp.CreateFileFromResourceBitmap("GalviRix.ToolbarLarge.bmp", thisAssembly)
        cmdGroup.SmallIconList = iBmp.CreateFileFromResourceBitmap("GalviRix.ToolbarSmall.bmp", thisAssembly)
        cmdGroup.LargeMainIcon = iBmp.CreateFileFromResourceBitmap("GalviRix.MainIconLarge.bmp", thisAssembly)
        cmdGroup.SmallMainIcon = iBmp.CreateFileFromResourceBitmap("GalviRix.MainIconSmall.bmp", thisAssembly)
        ' Each item appears both in the menu and on the toolbar.
        Dim iRet As Integer = swCommandItemType_e.swMenuItem Or swCommandItemType_e.swToolbarItem

        ' Position -1 appends the item. The other arguments give image index 0 or 1, the method
        ' run on click (ShowPMP_SW_JT or ShowPMP_JT_SW), PMPEnable as the enable check, and user
        ' IDs 0 and 1, matching mainItemID1 and mainItemID2.
        Dim cmdIndex0 As Integer = cmdGroup.AddCommandItem2("SW->JT Options", -1, "SW->JT Options", "SW->JT Options", 0, "ShowPMP_SW_JT", "PMPEnable", 0, iRet)

        Dim cmdIndex1 As Integer = cmdGroup.AddCommandItem2("JT->SW Options", -1, "JT->SW Options", "JT->SW Options", 0, "ShowPMP_JT_SW", "PMPEnable", 1, iRet)

        cmdGroup.HasToolbar = True
        cmdGroup.HasMenu = True
        cmdGroup.Activate()

        ' Builds a command tab for assembly, drawing and part documents.
        For Each nDocType As Integer In docTypes
            Dim tabMgr As ICommandTab
            tabMgr = iCmdMgr.GetCommandTab(nDocType, title)
            ' Not binds before And, and And before Or. An existing tab is therefore removed when
            ' no IDs were stored, and removal is also tried whenever the IDs changed.
            If tabMgr IsNot Nothing And Not bRet Or ignorePrevious Then
                iCmdMgr.RemoveCommandTab(tabMgr)
                tabMgr = Nothing
            End If
            ' A new tab gets two boxes: the first holds the whole group by its toolbar ID, the
            ' second the two option commands with horizontal text, with a separator placed before
            ' them.
            If tabMgr Is Nothing Then
                tabMgr = iCmdMgr.AddCommandTab(nDocType, title)
                Dim tabBox As CommandTabBox = tabMgr.AddCommandTabBox()

                Dim cmdIDs(0) As Integer
                Dim textType(0) As Integer
                cmdIDs(0) = cmdGroup.ToolbarId
                textType(0) = swCommandTabButtonTextDisplay_e.swCommandTabButton_TextHorizontal
                tabBox.AddCommands(cmdIDs, textType)

                Dim tabBox2 As CommandTabBox = tabMgr.AddCommandTabBox()
                cmdIDs = New Integer(1) {}
                textType = New Integer(1) {}
                cmdIDs(0) = cmdGroup.CommandID(cmdIndex0)
                cmdIDs(1) = cmdGroup.CommandID(cmdIndex1)
                textType(0) = swCommandTabButtonTextDisplay_e.swCommandTabButton_TextHorizontal
                textType(1) = swCommandTabButtonTextDisplay_e.swCommandTabButton_TextHorizontal
                tabBox2.AddCommands(cmdIDs, textType)
                tabMgr.AddSeparator(tabBox2, cmdIDs(0))
            End If

        Next
        thisAssembly = Nothing
    End Sub
    ''' <summary>
    ''' Errors during cleanup are swallowed so disconnecting continues.
    ''' </summary>
    Public Sub RemoveCommandMgr()
        Try
            iBmp.Dispose()
            iCmdMgr.RemoveCommandGroup(mainCmdGroupID)
        Catch e As Exception
        End Try
    End Sub
    Public Function AddPMP() As Boolean
        ppage = New UserPMPage()
        ppage.Init(iSwApp, Me)
        Return Nothing
    End Function
    Public Function RemovePMP() As Boolean
        ppage = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' True only when both arrays hold the same values the same number of times, in any order.
    ''' Example: {1, 0} against {0, 1} sorts to {0, 1} on both sides and matches; {0} against {0, 1}
    ''' fails on the count.
    ''' </summary>
    Public Function CompareIDs(ByVal storedIDs() As Integer, ByVal addinIDs() As Integer) As Boolean
        Dim listStoredIDs As New List(Of Integer)(storedIDs)
        Dim listAddinIDs As New List(Of Integer)(addinIDs)

        listAddinIDs.Sort()
        listStoredIDs.Sort()

        If listAddinIDs.Count <> listStoredIDs.Count Then
            Return False
        End If

        For i As Integer = 0 To listAddinIDs.Count - 1
            If listAddinIDs(i) <> listStoredIDs(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Attaches the document and sw events
    ''' </summary>
    Public Sub AttachEventHandlers()
        AttachSWEvents()
        'Listen for events on all currently open docs
        AttachEventsToAllDocuments()
    End Sub
    ''' <summary>
    ''' Detaches the document and sw events 
    ''' </summary>
    Public Sub DetachEventHandlers()
        ' SolidWorks events are detached first, then each document's handler.
        DetachSWEvents()
        'Close events on all currently open docs
        Dim doc As ModelDoc2
        Dim numKeys As Integer = openDocs.Count
        If numKeys > 0 Then
            Dim keys(numKeys - 1) As Object
            'Remove all document event handlers 
            openDocs.Keys.CopyTo(keys, 0)
            For Each KeyIn As Object In keys
                doc = CType(KeyIn, ModelDoc2)
                Dim keyHandler As DocumentEventHandler
                keyHandler = CType(openDocs(doc), DocumentEventHandler)
                keyHandler.DetachEventHandlers()
                doc = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds document or sw events when activated; to active documents to listen for button presses etc
    ''' </summary>
    Public Sub AttachEventsToAllDocuments()
        Dim modDoc As ModelDoc2
        ' Walks SolidWorks' document list. Documents already in openDocs keep their handler and
        ' only have their views reconnected, so repeated calls add no second handler.
        modDoc = CType(iSwApp.GetFirstDocument(), ModelDoc2)
        While modDoc IsNot Nothing
            If Not openDocs.Contains(modDoc) Then
                AttachModelDocEventHandler(modDoc)
            Else
                Dim docHandler As DocumentEventHandler
                docHandler = CType(openDocs(modDoc), DocumentEventHandler)
                If docHandler IsNot Nothing Then
                    docHandler.ConnectModelViews()
                End If
            End If
            modDoc = CType(modDoc.GetNext(), ModelDoc2)
        End While
    End Sub

    ''' <summary>
    ''' Chooses the handler class by SolidWorks document type (ModelDoc2.GetType returns the type
    ''' number, not the .NET type), then initializes, attaches and records the handler.
    ''' </summary>
    Public Function AttachModelDocEventHandler(ByVal modDoc As ModelDoc2) As Boolean
        If modDoc Is Nothing Then
            Return False
        End If
        Dim docHandler As DocumentEventHandler = Nothing

        If Not openDocs.Contains(modDoc) Then
            Select Case modDoc.GetType()
                Case CInt(swDocumentTypes_e.swDocPART)
                    docHandler = New PartEventHandler()
                Case CInt(swDocumentTypes_e.swDocASSEMBLY)
                    docHandler = New AssemblyEventHandler()
                Case CInt(swDocumentTypes_e.swDocDRAWING)
                    docHandler = New DrawingEventHandler()
            End Select
            docHandler.Init(iSwApp, Me, modDoc)
            docHandler.AttachEventHandlers()
            openDocs.Add(modDoc, docHandler)
        End If
    End Function

    ''' <summary>
    ''' Removes the document's entry from openDocs, so a later attach creates a new handler for it.
    ''' </summary>
    Public Sub DetachModelEventHandler(ByVal modDoc As ModelDoc2)
        Dim docHandler As DocumentEventHandler
        docHandler = CType(openDocs(modDoc), DocumentEventHandler)
        openDocs.Remove(modDoc)
        modDoc = Nothing
        docHandler = Nothing
    End Sub

    Function SldWorks_ActiveDocChangeNotify() As Integer
    End Function

    Function SldWorks_DocumentLoadNotify2(ByVal docTitle As String, ByVal docPath As String) As Integer
    End Function

    ''' <summary>
    ''' Attaches document events to a newly created document
    ''' </summary>
    Function SldWorks_FileNewNotify2(ByVal newDoc As Object, ByVal doctype As Integer, ByVal templateName As String) As Integer
        'A new document may have been created - attach document event listeners
        AttachEventsToAllDocuments()
    End Function

    Function SldWorks_ActiveModelDocChangeNotify() As Integer
    End Function

    ''' <summary>
    ''' Attaches document events to a newly opened document
    ''' </summary>
    Function SldWorks_FileOpenPostNotify(ByVal FileName As String) As Integer
        'A new document may have been opened - attach document event listeners 
        AttachEventsToAllDocuments()
    End Function

#End Region

    Public Shared configiter As Integer = 0

    ''' <summary>
    ''' Converts the active document's saved file with cad_run.cmd in SolidWorks_JT mode, writing to
    ''' saveFileName with the SW-&gt;JT configuration. It runs synchronously, so SolidWorks waits
    ''' until the script ends.
    ''' </summary>
    Public Sub SW_to_JT()

        Dim path = ""

        Dim objModel As ModelDoc2
        objModel = (iSwApp.ActiveDoc)

        ' The converter reads the file on disk, so a document without a path is refused.
        path = objModel.GetPathName

        If path = "" Then
            iSwApp.SendMsgToUser("A brand new document cannot be converted, please save first.")
            Return
        End If
        If (cad_run_cmd = "") Then
            iSwApp.SendMsgToUser("Error: " & cad_run_cmd & " Not found")
            Return
        End If
        Using theProc As Process = New Process()

            Try
                Dim command_line = ""
                ' Builds /C ""<cad_run_cmd>" SolidWorks_JT -i "<path>" -o "<saveFileName>" [-c
                ' "<config>"] [plmxml_only ]". The quote after /C and the one appended last wrap
                ' the whole command, since cmd.exe strips the outermost pair and would otherwise
                ' take the quotes around the script path.
                command_line = "/C  """""
                command_line += cad_run_cmd
                command_line += """ SolidWorks_JT -i """
                command_line += path
                command_line += """ -o """
                command_line += saveFileName
                command_line += """"
                If (sw_jt_CurrentConfiguration <> "") Then
                    command_line += " -c """
                    command_line += sw_jt_CurrentConfiguration
                    command_line += """"
                End If
                If (fileOp = 2) Then
                    command_line += " plmxml_only "
                End If
                command_line += """"
                If debug Then
                    iSwApp.SendMsgToUser("command_line: [" & command_line & "]")
                End If

                ' Starts cmd.exe directly, with these arguments and this working directory, rather
                ' than through the shell.
                theProc.StartInfo.UseShellExecute = False

                theProc.StartInfo.FileName = "cmd.exe"

                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                ' Blocks until the script ends. The exit code is shown only in debug mode and does
                ' not change what follows.
                theProc.WaitForExit()
                If debug Then
                    iSwApp.SendMsgToUser("process EC: [" & theProc.ExitCode.ToString & "]")
                End If
            Catch ex As Exception
                ' Failures to run the process are reported to the user instead of propagating back
                ' to SolidWorks.
                iSwApp.SendMsgToUser("cad_run_cmd " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Converts the JT file in saveFileName to an assembly in the TEMP folder using the JT-&gt;SW
    ''' configuration, then opens the result if the converter produced it.
    ''' </summary>
    Public Sub JT_to_SW()
        If (cad_run_cmd = "") Then
            iSwApp.SendMsgToUser("Error: " & cad_run_cmd & " Not found")
            Return
        End If
        Using theProc As Process = New Process()

            Try

                Dim wrkDirectory = Environment.GetEnvironmentVariable("TEMP")
                ' The output is the file name after the last separator, minus its last two
                ' characters, plus sldasm, placed in TEMP. Example: D:\d\car.jt gives car.jt, then
                ' car., then %TEMP%\car.sldasm.
                Dim indx As Integer = InStrRev(saveFileName, System.IO.Path.DirectorySeparatorChar)
                Dim ofName As String = Right(saveFileName, saveFileName.Length - indx)
                ofName = wrkDirectory & System.IO.Path.DirectorySeparatorChar & Left(ofName, ofName.Length - 2)
                ofName += "sldasm"


                Dim command_line = ""
                command_line = "/C  """""
                command_line += cad_run_cmd
                command_line += """ JT_SolidWorks -i """
                command_line += saveFileName
                command_line += """ -o """
                command_line += ofName
                command_line += """"
                If (jt_sw_CurrentConfiguration <> "") Then
                    command_line += " -c """
                    command_line += jt_sw_CurrentConfiguration
                    command_line += """"
                End If
                command_line += """"
                If debug Then
                    iSwApp.SendMsgToUser("command_line: [" & command_line & "]")
                End If

                theProc.StartInfo.UseShellExecute = False
                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin

                theProc.Start()
                theProc.WaitForExit()
                If debug Then
                    iSwApp.SendMsgToUser("process EC: [" & theProc.ExitCode.ToString & "]")
                End If
                ' When no output exists, nothing is opened and no message is shown.
                If (System.IO.File.Exists(ofName)) Then
                    Dim err = 0
                    Dim warn = 0
                    iSwApp.OpenDoc6(ofName, swDocumentTypes_e.swDocASSEMBLY, 1, "", err, warn)
                End If

            Catch ex As Exception
                iSwApp.SendMsgToUser("cad_run_cmd " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message)
            End Try

        End Using
    End Sub

    ''' <summary>
    ''' Same flow as JT_to_SW and the same JT_SolidWorks mode, but it strips six characters to name
    ''' the output and closes documents before opening the result.
    ''' </summary>
    Public Sub PLMXML_to_SW()
        If (cad_run_cmd = "") Then
            iSwApp.SendMsgToUser("Error: " & cad_run_cmd & " Not found")
            Return
        End If
        Using theProc As Process = New Process()

            Try


                Dim wrkDirectory = Environment.GetEnvironmentVariable("TEMP")
                Dim indx As Integer = InStrRev(saveFileName, System.IO.Path.DirectorySeparatorChar)
                Dim ofName As String = Right(saveFileName, saveFileName.Length - indx)
                ' Example: D:\d\car.plmxml gives car.plmxml, then car., then %TEMP%\car.sldasm.
                ofName = wrkDirectory & System.IO.Path.DirectorySeparatorChar & Left(ofName, ofName.Length - 6)
                ofName += "sldasm"

                Dim command_line = ""
                command_line = "/C  """""

                command_line += cad_run_cmd
                command_line += """ JT_SolidWorks -i """
                command_line += saveFileName
                command_line += """ -o """
                command_line += ofName

                command_line += """"

                If (jt_sw_CurrentConfiguration <> "") Then
                    command_line += " -c """
                    command_line += jt_sw_CurrentConfiguration
                    command_line += """"
                End If

                command_line += """"
                If debug Then
                    iSwApp.SendMsgToUser("command_line: [" & command_line & "]")
                End If

                theProc.StartInfo.UseShellExecute = False

                theProc.StartInfo.FileName = "cmd.exe"
                theProc.StartInfo.Arguments = command_line
                theProc.StartInfo.WorkingDirectory = ts_inst_bin
                theProc.Start()
                theProc.WaitForExit()
                If debug Then
                    iSwApp.SendMsgToUser("process EC: [" & theProc.ExitCode.ToString & "]")
                End If
                If debug Then
                    iSwApp.SendMsgToUser("OutputFileName: [" & ofName & "]")
                End If
                If (System.IO.File.Exists(ofName)) Then
                    Dim err = 0
                    Dim warn = 0
                    ' Other documents are closed before the result opens. With False, documents
                    ' that have unsaved changes stay open.
                    iSwApp.CloseAllDocuments(False)
                    iSwApp.OpenDoc6(ofName, swDocumentTypes_e.swDocASSEMBLY, 1, "", err, warn)
                End If

            Catch ex As Exception
                iSwApp.SendMsgToUser("cad_run_cmd " & theProc.StartInfo.WorkingDirectory & theProc.StartInfo.FileName & " - " & ex.Message)

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Menu callback for SW-&gt;JT. It sets the direction flag PMPHandler.OnClose relies on, shows
    ''' the page, refills its list from configNameArr and preselects the saved configuration.
    ''' </summary>
    Public Sub ShowPMP_SW_JT()
        sw_jt = True
        ppage.Settitle("SW->JT Options ")
        If Not ppage Is Nothing Then
            ppage.Show() ' this method pops up our PMP page
        End If
        UserPMPage.configurationList.Clear()
        For index = 0 To configNameArr.Count - 1
            UserPMPage.configurationList.AddItems(configNameArr(index))
        Next
        Dim indexOfConfiguration As Integer = 0
        Try
            Dim configurationFromFile As String
            ' Both pages read this one file and PMPHandler writes it, so the last saved choice
            ' from either page becomes the default for both.
            configFileName = Environment.GetEnvironmentVariable("APPDATA") & "\fabrikam\TSC_SolidWorks_JT.config"
            Dim file As System.IO.StreamReader
            file = My.Computer.FileSystem.OpenTextFileReader(configFileName)
            configurationFromFile = file.ReadLine()
            file.Close()
            ' Matches the file's first line against the names, ignoring case under Option Compare
            ' Text. An unknown name, a missing file or any read error falls back to the first
            ' entry.
            indexOfConfiguration = configNameArr.FindIndex(Function(value As String) value = configurationFromFile)
            If (indexOfConfiguration = -1) Then
                indexOfConfiguration = 0
            End If

        Catch
            indexOfConfiguration = 0
        End Try
        UserPMPage.configurationList.SetSelectedItem(indexOfConfiguration, True)
        ' Showing the page already makes the preselected entry the current configuration, even if
        ' the page is then cancelled.
        sw_jt_CurrentConfiguration = configNameArr(indexOfConfiguration)

        UserPMPage.configurationList.CurrentSelection = indexOfConfiguration
        UserPMPage.text1.Text = configDescArr(indexOfConfiguration)
    End Sub

    ''' <summary>
    ''' Mirror of ShowPMP_SW_JT for JT-&gt;SW; only the flag, the title and the current
    ''' configuration it sets differ.
    ''' </summary>
    Public Sub ShowPMP_JT_SW()
        sw_jt = False
        ppage.Settitle("JT->SW Options ")
        If Not ppage Is Nothing Then
            ppage.Show() ' this method pops up our PMP page
        End If
        UserPMPage.configurationList.Clear()
        For index = 0 To configNameArr.Count - 1
            UserPMPage.configurationList.AddItems(configNameArr(index))
        Next
        Dim indexOfConfiguration As Integer = 0
        Try
            Dim configurationFromFile As String
            configFileName = Environment.GetEnvironmentVariable("APPDATA") & "\fabrikam\TSC_SolidWorks_JT.config"
            Dim file As System.IO.StreamReader
            file = My.Computer.FileSystem.OpenTextFileReader(configFileName)
            configurationFromFile = file.ReadLine()
            file.Close()
            indexOfConfiguration = configNameArr.FindIndex(Function(value As String) value = configurationFromFile)
            If (indexOfConfiguration = -1) Then
                indexOfConfiguration = 0
            End If

        Catch
            indexOfConfiguration = 0
        End Try
        UserPMPage.configurationList.SetSelectedItem(indexOfConfiguration, True)
        jt_sw_CurrentConfiguration = configNameArr(indexOfConfiguration)

        UserPMPage.configurationList.CurrentSelection = indexOfConfiguration
        UserPMPage.text1.Text = configDescArr(indexOfConfiguration)
    End Sub

    ''' <summary>
    ''' Enable check for both commands: 0 disables them while no document is active, 1 enables them.
    ''' </summary>
    Function PMPEnable() As Integer
        If iSwApp.ActiveDoc Is Nothing Then
            Return 0
        End If
        Return 1
    End Function
End Class
