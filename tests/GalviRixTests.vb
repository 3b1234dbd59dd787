Imports System.Runtime.InteropServices
Imports GalviRix
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' xUnit makes a new instance for every test, so each test starts with its own Session, its own
''' SldWorks and one freshly connected add-in, and CommandManagers(1) and FileTypes hold nothing but
''' that add-in's entries.
''' </summary>
Public Class GalviRixTests
    Private ReadOnly session As New Session
    Private ReadOnly sw As SldWorks = session.Sw
    Private ReadOnly addin As New SwAddin

    Public Sub New()
        ' Shared fields keep their values from one test instance to the next in the same process,
        ' so they are emptied before ConnectToSW; otherwise a configuration chosen in one test
        ' could carry into another.
        SwAddin.sw_jt_CurrentConfiguration = ""
        SwAddin.jt_sw_CurrentConfiguration = ""
        ' Cookie 1 is the key under which the add-in's callbacks, command manager and file types
        ' are stored, so CallAddin, CommandManagers(1) and the cookies of the file types all use
        ' it.
        addin.ConnectToSW(sw, 1)
    End Sub

    <Theory>
    <InlineData(GetType(GalviRix.SwAddin), "GalviRix")>
    <InlineData(GetType(QuadeNix.SwAddin), "QuadeNix")>
    Public Sub RegistrationWritesTheAddinKeysAndUnregistrationRemovesThem(ByVal type As Type, ByVal title As String)
        ' Both registry keys are named by the class GUID in braces: the add-in key lives under
        ' LocalMachine and the startup key under CurrentUser.
        Dim keyName As String = "SOFTWARE\SolidWorks\Addins\{" & type.GUID.ToString() & "}"
        Dim startupName As String = "Software\SolidWorks\AddInsStartup\{" & type.GUID.ToString() & "}"
        ' The register function is found by its ComRegisterFunction attribute and invoked with
        ' Nothing as target, because it is Shared; the type is passed as its only argument.
        type.GetMethods().First(Function(m) m.IsDefined(GetType(ComRegisterFunctionAttribute), False)).Invoke(Nothing, {type})
        Assert.Equal(title, Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName).GetValue("Title"))
        Assert.Equal(1, Microsoft.Win32.Registry.CurrentUser.OpenSubKey(startupName).GetValue(Nothing))

        type.GetMethods().First(Function(m) m.IsDefined(GetType(ComUnregisterFunctionAttribute), False)).Invoke(Nothing, {type})
        ' OpenSubKey gives Nothing for a key that does not exist, so these asserts prove that
        ' unregistration deleted both keys.
        Assert.Null(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName))
        Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey(startupName))
    End Sub

    <Fact>
    Public Sub LoadingAddsTheCommandsFileTypesAndOptionsPage()
        Dim group As CommandGroup = sw.CommandManagers(1).Groups.Single()
        Assert.Equal("Fabrikam SW<->JT", group.Title)
        Assert.Equal({"SW->JT Options", "JT->SW Options"}, group.Items.Select(Function(i) i.Name))
        ' Expected in order of registration: Save As jt for doc types 1 and 2 (part and assembly
        ' in swDocumentTypes_e), Save As plmxml for assemblies, and then Open items (DocType -1,
        ' FileType.OpenItem) for plmxml and jt.
        Assert.Equal({"jt 1", "jt 2", "plmxml 2", "plmxml -1", "jt -1"}, sw.FileTypes.Select(Function(t) t.Extension & " " & t.DocType))

        sw.NewDocument(swDocumentTypes_e.swDocPART)
        ' Items are numbered across every group by CommandItems, so 2 is the JT->SW item; the new
        ' part is needed because the enable callback gives 0 when no document is open.
        sw.RunCommand(2)
        Assert.Equal("JT->SW Options  26.1", session.Page.Title)
    End Sub

    <Fact>
    Public Sub OptionsAreEnabledOnlyWithADocument()
        Assert.Equal(0, sw.CommandEnabled(1))
        sw.NewDocument(swDocumentTypes_e.swDocDRAWING)
        Assert.Equal(1, sw.CommandEnabled(1))
    End Sub

    <Fact>
    Public Sub AnOpenedDocumentIsHandledUntilItCloses()
        ' The part file holds its kind as text; no Open item claims sldprt, so Open falls through
        ' to OpenDoc6.
        sw.Open(session.File("models/bolt.sldprt", "part"))
        Assert.Equal(1, addin.OpenDocumentsTable.Count)
        ' CloseDoc raises the document's DestroyNotify2, and the test expects the add-in's table
        ' to lose the entry.
        sw.CloseDoc()
        Assert.Equal(0, addin.OpenDocumentsTable.Count)
    End Sub

    <Fact>
    Public Sub UnloadingRemovesTheFileTypesAndCommands()
        Assert.Throws(Of ArgumentException)(Function() addin.DisconnectFromSW())
        Assert.Empty(sw.FileTypes)
        Assert.Empty(sw.CommandManagers(1).Groups)
    End Sub

    <Fact>
    Public Sub TheConfigurationChosenOnThePageIsUsedByTheNextConversion()
        sw.Open(session.File("models/bolt.sldprt", "part"))
        sw.RunCommand(1)
        Assert.Equal({"Default", "Fine", "Precise"}, UserPMPage.configurationList.Items)
        session.Page.SelectItem(1, 1)
        Assert.Equal("Finer tessellation for review", UserPMPage.text1.Text)
        session.Page.Close(True)

        sw.RunCommand(1)
        Assert.Equal(1, UserPMPage.configurationList.CurrentSelection)
        session.Page.SelectItem(1, 2)
        session.Page.Close(False)
        Dim output As String = Path.Combine(session.Folder, "bolt.jt")
        sw.SaveAs(output)
        Assert.StartsWith("JT source=" & session.Folder & "/models/bolt.sldprt configuration=Fine", System.IO.File.ReadAllText(output))
    End Sub

    <Fact>
    Public Sub TheConfigurationListSkipsLinesWithoutAQuoteAndKeepsEmptyDescriptions()
        ' The replacement script writes four CRLF lines to its third argument: Plain followed by a
        ' quote, no quote, an empty line, and Named, a quote, Its description. The line without a
        ' quote and the empty line are dropped, and the text after the quote becomes the
        ' description, which may be empty.
        SwAddin.cad_run_cmd = session.File("cad_run.cmd", "#!/bin/sh", "printf 'Plain""\r\nno quote\r\n\r\nNamed""Its description' > ""$3""")
        ' The script runs through /bin/sh and is started directly, so it needs the execute bit.
        Process.Start("chmod", "+x """ & SwAddin.cad_run_cmd & """").WaitForExit()
        sw.NewDocument(swDocumentTypes_e.swDocPART)
        sw.RunCommand(1)
        Assert.Equal({"Default", "Plain", "Named"}, SwAddin.configNameArr)
        Assert.Equal({"Default Configuration", "", "Its description"}, SwAddin.configDescArr)

        ' A script path that does not exist must give the message, which carries the path in
        ' brackets, rather than an exception.
        SwAddin.cad_run_cmd = session.Folder & "/missing/cad_run.cmd"
        sw.RunCommand(1)
        Assert.Contains("Cant locate [" & SwAddin.cad_run_cmd & "]", sw.Messages)
    End Sub

    <Fact>
    Public Sub SaveAsJtWritesThePartsOfAPartAndOfAnAssembly()
        sw.Open(session.File("models/bolt.sldprt", "part"))
        sw.SaveAs(Path.Combine(session.Folder, "bolt.jt"))
        sw.Open(session.Assembly())
        sw.SaveAs(Path.Combine(session.Folder, "top.jt"))

        Dim models As String = session.Folder & "/models/"
        ' The first line of each jt is a header and is skipped; the lines after it are part
        ' followed by the full path of the source part.
        Assert.Equal({"part " & models & "bolt.sldprt"}, System.IO.File.ReadAllLines(Path.Combine(session.Folder, "bolt.jt")).Skip(1))
        ' The assembly's output names only parts, one of them from models/sub, so the sub-assembly
        ' itself adds no line of its own.
        Assert.Equal({"part " & models & "bolt.sldprt", "part " & models & "plate.sldprt", "part " & models & "sub/pin.sldprt"},
                     System.IO.File.ReadAllLines(Path.Combine(session.Folder, "top.jt")).Skip(1))
    End Sub

    <Fact>
    Public Sub SaveAsPlmxmlNamesTheAssemblysParts()
        sw.Open(session.Assembly())
        sw.SaveAs(Path.Combine(session.Folder, "top.plmxml"))
        Dim plmxml As String = System.IO.File.ReadAllText(Path.Combine(session.Folder, "top.plmxml"))
        Assert.StartsWith("<PLMXML", plmxml)
        Assert.Contains("location=""" & session.Folder & "/models/sub/pin.sldprt""", plmxml)
    End Sub

    <Fact>
    Public Sub OpeningAPlmxmlClosesTheSavedDocumentsAndOpensTheConvertedAssembly()
        ' Two ProductInstance locations become the two components of the converted assembly, and
        ' their paths are kept exactly as written.
        Dim plmxml As String = session.File("in/gear.plmxml", "<PLMXML>", "<ProductInstance location=""/models/a.sldprt""/>", "<ProductInstance location=""/models/b.sldprt""/>", "</PLMXML>")
        Dim unsaved As ModelDoc2 = sw.NewDocument(swDocumentTypes_e.swDocPART)
        sw.Open(session.File("models/bolt.sldprt", "part"))
        sw.Open(plmxml)
        Dim assembly As AssemblyDoc = sw.ActiveDoc
        ' CloseAllDocuments(False) keeps documents that have no path, so the unsaved part stays
        ' open, the bolt part is closed, and the converted assembly is added last.
        Assert.Equal({unsaved, assembly}, sw.Documents)
        Assert.Equal(session.InTemp("gear.sldasm"), assembly.GetPathName())
        Assert.Equal({"/models/a.sldprt", "/models/b.sldprt"}, CType(assembly.GetComponents(True), Object()).Select(Function(c) c.GetPathName()))
    End Sub

    <Fact>
    Public Sub OpeningAJtOpensTheConvertedAssemblyInTemp()
        sw.Open(session.File("models/bolt.sldprt", "part"))
        sw.Open(session.File("in/model.jt", "JT", "part /models/a.sldprt"))
        ' Unlike the plmxml case, opening a jt leaves bolt open next to the converted assembly.
        Assert.Equal(2, sw.Documents.Count)
        Assert.Equal(session.InTemp("model.sldasm"), sw.ActiveDoc.GetPathName())
        Assert.Equal("/models/a.sldprt", sw.ActiveDoc.GetComponents(True)(0).GetPathName())
    End Sub

    <Fact>
    Public Sub ANewDocumentIsNotConverted()
        sw.NewDocument(swDocumentTypes_e.swDocPART)
        ' A new document has an empty path, so Save As is refused with a message and no output
        ' file is written.
        sw.SaveAs(Path.Combine(session.Folder, "new.jt"))
        Assert.Contains("A brand new document cannot be converted, please save first.", sw.Messages)
        Assert.False(System.IO.File.Exists(Path.Combine(session.Folder, "new.jt")))
    End Sub

    <Fact>
    Public Sub SaveAsNamesLoseTheRepeatedExtensionAndKeepTheirCase()
        sw.NewDocument(swDocumentTypes_e.swDocASSEMBLY)
        ' SaveAs passes the name plus . plus the lower-case extension. My.JT.Model.jt.jt loses
        ' only its last .jt, so the case of the rest is kept. Top.PLMXML.plmxml becomes
        ' Top.plmxml, keeping the lower-case extension.
        addin.JT_FileSave("/Out/My.JT.Model.jt.jt")
        Assert.Equal("/Out/My.JT.Model.jt", SwAddin.saveFileName)
        addin.PLMXML_FileSave("/out/Top.PLMXML.plmxml")
        Assert.Equal("/out/Top.plmxml", SwAddin.saveFileName)
    End Sub
End Class
