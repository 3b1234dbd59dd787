' Builds a SolidWorks PropertyManager page with one tab, a group box, a configuration list box, a
' description label and a text box. Before showing it, Show refreshes the shared configuration
' name and description lists in SwAddin by running an external converter through cmd.exe. The
' converter writes a text file in TEMP, and each line containing a double quote becomes one name
' and one description, after a leading Default entry. Init must run first, because it creates the
' page and controls that Show and Settitle use.
Option Compare Text

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class UserPMPage
#Region "Class Members"
    Private iSwApp As SldWorks
    Private userAddin As SwAddin
    Private handler As PMPHandler

    Private ppage As PropertyManagerPage2
    Private group1 As PropertyManagerPageGroup
    ''' <summary>
    ''' Shared, so each AddControls call replaces these for every instance; they point at the
    ''' controls of the most recently built page.
    ''' </summary>
    Public Shared configurationList As PropertyManagerPageListbox
    Public Shared label2 As PropertyManagerPageLabel
    Public Shared tab1 As PropertyManagerPageTab
    Public Shared text1 As PropertyManagerPageTextbox

    ''' <summary>
    ''' Control IDs passed to AddTab, AddGroupBox and AddControl; they must stay distinct so the
    ''' controls can be told apart in the handler's callbacks.
    ''' </summary>
    Private group1ID As Integer = 0
    Private configurationListID As Integer = 1
    Private tab1ID As Integer = 2
    Private label2ID As Integer = 3
    Private text1ID As Integer = 4
    ''' <summary>
    ''' Appended to the page title at creation and in Settitle; the leading space separates it from
    ''' the name.
    ''' </summary>
    Private cadverter_ver As String = " 26.1"
#End Region

    ' Initialize variables
    Public Sub Init(ByVal sw As SldWorks, ByVal addin As SwAddin)
        iSwApp = sw
        userAddin = addin

        ' Create the page and the controls
        CreatePage()
        ' Order matters: AddControls adds the tab and controls to the page that CreatePage has
        ' just created.
        AddControls()
    End Sub

    ' Display the page
    Public Sub Show()
        ' With no command the converter is skipped, but the page is still shown at the end with
        ' whatever lists SwAddin already holds.
        If SwAddin.cad_run_cmd = "" Then
            iSWApp.SendMsgToUser("TS_INST not defined")
        Else
            Dim sTempDir As String = Environment.GetEnvironmentVariable("TEMP")
            Dim found As Integer

            If SwAddin.debug Then
                iSwApp.SendMsgToUser("cad_run_cmd: [" + SwAddin.cad_run_cmd + "]")
            End If

            If System.IO.File.Exists(SwAddin.cad_run_cmd) Then
                Using p As New System.Diagnostics.Process
                    Try
                        ' The output file name follows the direction flag, e.g. TEMP C:\T with
                        ' sw_jt True gives C:\T\SolidWorks_JT.txt.
                        Dim outFilePath As String = sTempDir
                        If SwAddin.sw_jt Then
                            outFilePath += System.IO.Path.DirectorySeparatorChar & "SolidWorks_JT.txt"
                        Else
                            outFilePath += System.IO.Path.DirectorySeparatorChar & "JT_SolidWorks.txt"
                        End If

                        Dim the_cmd As String = ""
                        ' The whole command is wrapped in an extra pair of quotes because cmd /C
                        ' strips the first and last quote. For example, ""C:\x\run.bat"
                        ' SolidWorks_JT -l "C:\T\SolidWorks_JT.txt" " runs with the quotes around
                        ' both paths kept.
                        the_cmd = "/C  """""
                        the_cmd += SwAddin.cad_run_cmd
                        If SwAddin.sw_jt Then
                            the_cmd += """ SolidWorks_JT -l """
                        Else
                            the_cmd += """ JT_SolidWorks -l """
                        End If
                        the_cmd += outFilePath
                        the_cmd += """ "" "
                        If SwAddin.debug Then
                            iSWApp.SendMsgToUser("command_line: [" + the_cmd + "]")
                        End If

                        p.StartInfo.UseShellExecute = False
                        p.StartInfo.FileName = "cmd.exe"
                        p.StartInfo.Arguments = the_cmd
                        p.StartInfo.WorkingDirectory = SwAddin.ts_inst_bin
                        p.Start()
                        System.Threading.Thread.Sleep(20)
                        ' The list is read only after the converter has finished writing it.
                        p.WaitForExit()
                        System.Threading.Thread.Sleep(20)
                        If SwAddin.debug Then
                            iSWApp.SendMsgToUser("process EC: [" + p.ExitCode.ToString() + "]")
                        End If

                        ' A missing output file is treated as a failed run, and the lists fall
                        ' back to Default alone.
                        If System.IO.File.Exists(outFilePath) Then
                            Dim config_cnt As Integer = 0

                            Dim file_line As String
                            Dim fileReader_cnt As System.IO.StreamReader

                            ' determine number of lines
                            fileReader_cnt = My.Computer.FileSystem.OpenTextFileReader(outFilePath)
                            Do While fileReader_cnt.Peek >= 0
                                file_line = fileReader_cnt.ReadLine()
                                If file_line.Length > 0 Then
                                    found = InStr(file_line, """")
                                    If found > 0 Then
                                        config_cnt += 1
                                    End If
                                End If
                            Loop
                            fileReader_cnt.Close()

                            ' The lists are rebuilt from scratch. configiter tracks their shared
                            ' length, which stays equal because every branch adds one name and one
                            ' description together.
                            SwAddin.configNameArr.Clear()
                            SwAddin.configDescArr.Clear()
                            SwAddin.configiter = 0

                            ' Read Names/Descriptions arrays
                            SwAddin.configNameArr.Add("Default")
                            SwAddin.configDescArr.Add("Default Configuration")
                            SwAddin.configiter += 1
                            Dim fileReader As System.IO.StreamReader
                            fileReader = My.Computer.FileSystem.OpenTextFileReader(outFilePath)
                            Do While fileReader.Peek >= 0
                                Dim file_line_2 As String
                                file_line_2 = fileReader.ReadLine()
                                If file_line_2.Length > 0 Then
                                    ' The first quote splits the line. For example, Cfg1"Blue
                                    ' version gives found 5, name Cfg1 from Left 4, and
                                    ' description Blue version from Right 17-5=12. A line that
                                    ' starts with a quote gives an empty name.
                                    found = InStr(file_line_2, """")
                                    If found > 0 Then
                                        SwAddin.configNameArr.Add(Left(file_line_2, found - 1))
                                        ' A line ending in its first quote, such as Cfg1", leaves
                                        ' 0 characters after it, so the description is empty.
                                        If file_line_2.Length - found > 0 Then
                                            SwAddin.configDescArr.Add(Right(file_line_2, file_line_2.Length - found))
                                        Else
                                            SwAddin.configDescArr.Add("")
                                        End If
                                        SwAddin.configiter += 1
                                    End If
                                End If
                            Loop
                            fileReader.Close()
                            ' Deleting the file stops a later run, whose converter writes nothing,
                            ' from picking up this list through File.Exists.
                            My.Computer.FileSystem.DeleteFile(outFilePath)
                        Else
                            If SwAddin.debug Then
                                iSwApp.SendMsgToUser("Failed to get Configurations ")
                            End If
                            SwAddin.configNameArr.Clear()
                            SwAddin.configDescArr.Clear()
                            SwAddin.configiter = 0
                            SwAddin.configNameArr.Add("Default")
                            SwAddin.configDescArr.Add("Default Configuration")
                            SwAddin.configiter += 1
                        End If
                    Catch ex As Exception
                        ' Any failure to start the process or read the file ends up here. The
                        ' lists keep whatever was added before the failure, and the page is still
                        ' shown.
                        iSwApp.SendMsgToUser("Error: cad_run_cmd " + p.StartInfo.WorkingDirectory + p.StartInfo.FileName + " - " + ex.Message)
                    End Try
                End Using
            Else
                iSWApp.SendMsgToUser("Cant locate [" + SwAddin.cad_run_cmd + "]")
            End If
        End If
        ' Reached on every path, including a missing or failed command.
        ppage.Show()
    End Sub

    ' Change the title of the page
    Public Sub Settitle(ByVal CADVerterName As String)
        ' Replaces the whole title, e.g. a name of X gives X 26.1.
        ppage.Title = CADVerterName + cadverter_ver
    End Sub

    ' Create the page
    Public Sub CreatePage()
        ' Get the handler
        handler = New PMPHandler
        ' The handler receives the page's events, so it is initialized before being passed to
        ' CreatePropertyManagerPage.
        handler.Init(iSwApp, userAddin)

        ' Create the property manager page
        Dim options As Integer
        ' The sum combines the OK and Cancel button flags, so the page gets both buttons.
        options = CInt(swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton + swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton)
        ppage = iSwApp.CreatePropertyManagerPage("SW JT Options" + cadverter_ver, options, handler, 0)
    End Sub

    ' Add the controls to the PMP
    Public Sub AddControls()

        ' Add a groupbox
        Dim controlType As Integer
        Dim align As Integer
        Dim options As Integer

        ' The tab must exist first, because the group box is added to the tab rather than directly
        ' to the page.
        tab1 = ppage.AddTab(tab1ID, "Configurations", "", 0)
        group1 = tab1.AddGroupBox(group1ID, "Configuration :", swAddGroupBoxOptions_e.swGroupBoxOptions_Visible)
        group1.Expanded = True

        controlType = swPropertyManagerPageControlType_e.swControlType_Listbox
        align = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent
        ' These visible-and-enabled options are reused unchanged for the label and the text box
        ' below.
        options = swAddControlOptions_e.swControlOptions_Visible Or swAddControlOptions_e.swControlOptions_Enabled
        configurationList = (group1.AddControl(configurationListID, controlType, "List here", align, options, "List of found configurations"))
        ' Fixed height, so several configurations show without scrolling.
        configurationList.Height = 150

        controlType = swPropertyManagerPageControlType_e.swControlType_Label
        align = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge
        label2 = group1.AddControl(label2ID, controlType, "Description :", align, options, "Configuration description")

        controlType = swPropertyManagerPageControlType_e.swControlType_Textbox
        align = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent
        text1 = group1.AddControl(text1ID, controlType, "", align, options, "Configuration description")
    End Sub

End Class
