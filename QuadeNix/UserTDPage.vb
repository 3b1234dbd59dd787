' Builds and fills a SolidWorks PropertyManager page of upload options: one tab and group holding
' checkboxes, server and sign-in text boxes, project, config and output-type list boxes, and
' upload-type and conversion-type combo boxes. Init must run first: it creates the page with a
' TDPageHandler bound to this instance, then adds the controls, because AddControls builds on the
' page that CreatePage made. SetDefaults copies the settings held in SwAddin's shared fields and
' the shared project, config and output-type lists into those controls. Show displays the page and
' reselects the stored project and config. Controls, IDs and lists are Shared, so the process has
' one set of them, and each new page replaces the last.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Public Class UserTDPage

    ''' <summary>
    ''' Set only by Init and handed on to the handler in CreatePage.
    ''' </summary>
    Dim iSwApp As SldWorks
    Dim userAddin As SwAddin

    ' definitions
    Dim handler As TDPageHandler
    ''' <summary>
    ''' Created in CreatePage; AddControls and Show both call into it, so CreatePage has to run
    ''' before either of them.
    ''' </summary>
    Dim ppage As PropertyManagerPage2

    Dim Configuration_Group As PropertyManagerPageGroup
    Public Shared Configuration_Tab As PropertyManagerPageTab

    ''' <summary>
    ''' Every control on the page gets its own integer ID, and the IDs declared in this class are
    ''' all distinct, running from 0 to 26; a new control needs an unused ID.
    ''' </summary>
    Dim Configuration_GroupID As Integer = 0
    Dim Configuration_TabID As Integer = 1

    Public Shared TS_TDP_ServerUrl_Label As PropertyManagerPageLabel
    Dim TS_TDP_ServerUrl_LabelID As Integer = 2
    Public Shared TS_TDP_ServerUrl_TextID As Integer = 3
    Public Shared TS_TDP_ServerUrl_Text As PropertyManagerPageTextbox

    Public Shared TS_TDP_UserEmail_Label As PropertyManagerPageLabel
    Dim TS_TDP_UserEmail_LabelID As Integer = 15
    Public Shared TS_TDP_UserEmail_TextID As Integer = 16
    Public Shared TS_TDP_UserEmail_Text As PropertyManagerPageTextbox

    Public Shared TS_TDP_UserPassword_Label As PropertyManagerPageLabel
    Dim TS_TDP_UserPassword_LabelID As Integer = 17
    Public Shared TS_TDP_UserPassword_TextID As Integer = 18
    Public Shared TS_TDP_UserPassword_Text As PropertyManagerPageTextbox


    Public Shared TS_TDP_Refresh_Button As PropertyManagerPageButton
    Public Shared TS_TDP_Refresh_ButtonID As Integer = 22

    Public Shared TS_TDP_Project_Label As PropertyManagerPageLabel
    Dim TS_TDP_Project_LabelID As Integer = 4
    Public Shared TS_TDP_Project_TextID As Integer = 5
    Public Shared TS_TDP_Project_Text As PropertyManagerPageTextbox
    Public Shared TS_TDP_Project_ListID As Integer = 6
    Public Shared TS_TDP_Project_List As PropertyManagerPageListbox

    Public Shared TS_TDP_Config_Label As PropertyManagerPageLabel
    Dim TS_TDP_Config_LabelID As Integer = 7
    Public Shared TS_TDP_Config_TextID As Integer = 8
    Public Shared TS_TDP_Config_Text As PropertyManagerPageTextbox
    Public Shared TS_TDP_Config_ListID As Integer = 9
    Public Shared TS_TDP_Config_List As PropertyManagerPageListbox


    Public Shared TS_TDP_OutputTypes_Label As PropertyManagerPageLabel
    Dim TS_TDP_OutputTypes_LabelID As Integer = 24
    Public Shared TS_TDP_OutputTypes_List As PropertyManagerPageListbox
    Public Shared TS_TDP_OutputTypes_ListID As Integer = 23
    Public Shared TS_TDP_OutputTypesClear_Button As PropertyManagerPageButton
    Public Shared TS_TDP_OutputTypesClear_ButtonID As Integer = 25
    Public Shared TS_TDP_OutputTypesSelectAll_Button As PropertyManagerPageButton
    Public Shared TS_TDP_OutputTypesSelectAll_ButtonID As Integer = 26

    Public Shared TS_TDP_UploadType_Label As PropertyManagerPageLabel
    Dim TS_TDP_UploadType_LabelID As Integer = 10
    Public Shared TS_TDP_UploadType_TextID As Integer = 11
    Public Shared TS_TDP_UploadType_Text As PropertyManagerPageCombobox

    Public Shared TS_TDP_ConvType_Label As PropertyManagerPageLabel
    Public Shared TS_TDP_ConvType_LabelID As Integer = 13
    Public Shared TS_TDP_ConvType_TextID As Integer = 14
    Public Shared TS_TDP_ConvType_Text As PropertyManagerPageCombobox

    ''' <summary>
    ''' Despite the Button names, these four are checkboxes; their IDs are Shared so other classes
    ''' can read them without an instance.
    ''' </summary>
    Public Shared TS_TDP_ReadMotion_Button As PropertyManagerPageCheckbox
    Public Shared ReadMotionbuttonID As Integer = 12

    Public Shared TS_TDP_WaitForUpload_Button As PropertyManagerPageCheckbox
    Public Shared WaitForUploadbuttonID As Integer = 19
    ''' <summary>
    ''' The Delete TDP and Copy checkboxes are created only when SwAddin.TS_TDP_DiagnosticRequired
    ''' is non-empty, and otherwise stay Nothing; SetDefaults tests for that.
    ''' </summary>
    Public Shared TS_TDP_DeleteTDP_Button As PropertyManagerPageCheckbox
    Public Shared DeleteTDPbuttonID As Integer = 20
    Public Shared TS_TDP_Copy_Button As PropertyManagerPageCheckbox
    Public Shared CopybuttonID As Integer = 21

    'TDP_Folder
    Dim TS_TDP_NumFolderItems As Integer = 2

    Public Shared TS_TDP_FolderItems(2) As String
    ''' <summary>
    ''' Read as parallel lists: entry i of ID, Name and Description describes the same project, so
    ''' all three must keep the same length and order. AddControls empties them.
    ''' </summary>
    Public Shared TS_TDP_ProjectID As New System.Collections.Generic.List(Of String)
    Public Shared TS_TDP_ProjectName As New System.Collections.Generic.List(Of String)
    Public Shared TS_TDP_ProjectDescription As New System.Collections.Generic.List(Of String)
    Dim TS_TDP_NumProjectItems As Integer = 0

    ''' <summary>
    ''' Parallel config lists indexed the same way as the project lists; SetDefaults and Show look
    ''' up the chosen config by its ID here and display its Name and Description.
    ''' </summary>
    Public Shared TS_TDP_ConfigID As New System.Collections.Generic.List(Of String)
    Public Shared TS_TDP_ConfigName As New System.Collections.Generic.List(Of String)
    Public Shared TS_TDP_ConfigDescription As New System.Collections.Generic.List(Of String)
    Dim TS_TDP_NumConfigItems As Integer = 0

    ''' <summary>
    ''' In VB the bound (2) is the upper index, so this holds the three upload types, and the
    ''' loops stop at TS_TDP_NumUploadTypes.
    ''' </summary>
    Public Shared TS_TDP_UploadTypes(2) As String
    Dim TS_TDP_NumUploadTypes As Integer = 3

    ''' <summary>
    ''' The bound 4 gives the five conversion types, and TS_TDP_NumConvTypes limits the loops.
    ''' </summary>
    Public Shared TS_TDP_ConvTypes(4) As String
    Dim TS_TDP_NumConvTypes As Integer = 5

    ''' <summary>
    ''' Names shown in the output-types list box; AddControls clears it and SetDefaults adds one
    ''' list entry per name, in order.
    ''' </summary>
    Public Shared TS_TDP_OutputTypesName As New System.Collections.Generic.List(Of String)

    ''' <summary>
    ''' Stores the application and add-in objects, then builds the page and its controls; the two
    ''' calls must stay in this order because AddControls adds to the page CreatePage returns.
    ''' </summary>
    Public Sub Init(ByVal sw As SldWorks, ByVal addin As SwAddin)

        iSwApp = sw
        userAddin = addin

        CreatePage()
        AddControls()

    End Sub ' public sub Init(...)

    ''' <summary>
    ''' Displays the page, then reselects the project and config whose IDs are stored on SwAddin,
    ''' falling back to SwAddin's default indexes when the stored ID is not in the list.
    ''' </summary>
    Public Sub Show()

        ppage.Show()

        'set project
        Dim projectIndex As Short
        Dim configIndex As Short

        ' FindIndex returns -1 when no entry matches; with IDs {"a","b","c"} and a stored ID of
        ' "b" the result is 1, so the list selects its second row.
        projectIndex = TS_TDP_ProjectID.FindIndex(Function(value) value = SwAddin.TS_TDP_ProjectId)

        ' The project list takes the index through CurrentSelection, while the config list below
        ' uses SetSelectedItem.
        If projectIndex >= 0 Then
            TS_TDP_Project_List.CurrentSelection = projectIndex
        Else
            TS_TDP_Project_List.CurrentSelection = SwAddin.TS_TDP_ProjectDefId
        End If

        configIndex = TS_TDP_ConfigID.FindIndex(Function(value) value = SwAddin.TS_TDP_ConfigId)

        If configIndex >= 0 Then
            TS_TDP_Config_List.SetSelectedItem(configIndex, True)
        Else
            TS_TDP_Config_List.SetSelectedItem(SwAddin.TS_TDP_ConfigDefId, True)
        End If


    End Sub ' public sub Show()

    ''' <summary>
    ''' Creates the handler, fills the upload- and conversion-type arrays and creates the page
    ''' itself; the arrays must be filled here because AddControls hands them to the combo boxes.
    ''' </summary>
    Public Sub CreatePage()

        Dim ppageError As Integer
        Dim ppageOptions As Integer

        ' The handler is given this page instance as well as the application and add-in.
        handler = New TDPageHandler
        handler.Init(iSwApp, userAddin, Me)

        ' Array position is the combo box index: SetDefaults maps a stored type name back to its
        ' position, and AddControls picks defaults by position, so reordering these changes the
        ' defaults.
        TS_TDP_UploadTypes(0) = "SOURCE"
        TS_TDP_UploadTypes(1) = "INTERMEDIATE"
        TS_TDP_UploadTypes(2) = "JT"

        TS_TDP_ConvTypes(0) = "GCO"
        TS_TDP_ConvTypes(1) = "PARASOLID"
        TS_TDP_ConvTypes(2) = "PARASOLID_TRANS"
        TS_TDP_ConvTypes(3) = "PARASOLID_DELETE"
        TS_TDP_ConvTypes(4) = "PARASOLID_TRANS_DELETE"

        ' The options are bit flags combined with Or, giving a page with both an OK and a Cancel
        ' button.
        ppageOptions = swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton Or _
                    swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton

        ' ppageError is passed by reference and receives the error code from page creation.
        ppage = iSwApp.CreatePropertyManagerPage("SW->NordvaleXR Options", ppageOptions,
        handler, ppageError)

    End Sub

    ''' <summary>
    ''' Empties the shared lists, then adds every control to a single group inside one tab, in
    ''' display order, and sets the combo-box defaults.
    ''' </summary>
    Public Sub AddControls()

        Dim controlTypeUpload As Integer
        Dim controlAlignUpload As Integer
        Dim controlOptionsUpload As Integer

        Dim envVar As String

        envVar = System.Environment.GetEnvironmentVariable("TSC_DEBUG")

        ' Clearing the shared lists means a second page starts with empty project, config and
        ' output-type data rather than appending to the previous page's entries.
        TS_TDP_ProjectID.Clear()
        TS_TDP_ProjectName.Clear()
        TS_TDP_ProjectDescription.Clear()

        TS_TDP_ConfigID.Clear()
        TS_TDP_ConfigName.Clear()
        TS_TDP_ConfigDescription.Clear()

        TS_TDP_OutputTypesName.Clear()

        ' An exception at any AddControl call stops the controls after it from being added; the
        ' Catch only prints the message, so Init still returns normally.
        Try


            Configuration_Tab = ppage.AddTab(Configuration_TabID, "Configurations", "", controlOptionsUpload)

            Configuration_Group = Configuration_Tab.AddGroupBox(Configuration_GroupID, "Configuration :", swAddGroupBoxOptions_e.swGroupBoxOptions_Visible)
            Configuration_Group.Expanded = True

            ' Read motion checkbox
            Dim lControlType As Integer
            Dim lAlign As Integer

            lControlType = swPropertyManagerPageControlType_e.swControlType_Checkbox
            lAlign = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent
            ' From here on every control is added both visible and enabled with these same
            ' options.
            controlOptionsUpload = swAddControlOptions_e.swControlOptions_Visible Or swAddControlOptions_e.swControlOptions_Enabled

            TS_TDP_ReadMotion_Button = Configuration_Group.AddControl( _
                ReadMotionbuttonID, lControlType, "Read motion", lAlign, controlOptionsUpload,
                "Read motion - Ensure Motion Workbech active and Motion Analysis")

            TS_TDP_WaitForUpload_Button = Configuration_Group.AddControl( _
                WaitForUploadbuttonID, lControlType, "Wait for Upload", lAlign, controlOptionsUpload,
                "Pause until upload finished")

            ' The two diagnostic checkboxes exist only in this case; SetDefaults checks
            ' TS_TDP_DeleteTDP_Button for Nothing and sets Copy in that same branch, since both
            ' are created together.
            If Not String.IsNullOrEmpty(SwAddin.TS_TDP_DiagnosticRequired) Then

                TS_TDP_DeleteTDP_Button = Configuration_Group.AddControl( _
                    DeleteTDPbuttonID, lControlType, "Delete TDP", lAlign, controlOptionsUpload,
                    "Deletes TDP & TDP Folder")

                TS_TDP_Copy_Button = Configuration_Group.AddControl( _
                    CopybuttonID, lControlType, "Copy", lAlign, controlOptionsUpload,
                    "Copys Data local")

            End If


            ' Server URL textbox, label
            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            ' Each setting is a label at the left edge followed by its input indented beneath it;
            ' the type and alignment variables are reassigned before each AddControl, so a new
            ' control must set both.
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_ServerUrl_Label = Configuration_Group.AddControl( _
                TS_TDP_ServerUrl_LabelID, controlTypeUpload, "ServerUrl :", controlAlignUpload, controlOptionsUpload,
                "URL of Nordvale Experience Server default to enviroment var TS_TDP_ServerUrl")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Textbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_ServerUrl_Text = Configuration_Group.AddControl( _
                TS_TDP_ServerUrl_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "URL of Nordvale Experience Server default to enviroment var TS_TDP_ServerUrl")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_UserEmail_Label = Configuration_Group.AddControl( _
                TS_TDP_UserEmail_LabelID, controlTypeUpload, "User Email :", controlAlignUpload, controlOptionsUpload,
                "User Email address for use on the Nordvale Experience Server default to enviroment var TS_TDP_UserEmail")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Textbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_UserEmail_Text = Configuration_Group.AddControl( _
                TS_TDP_UserEmail_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "User Email address for use on the Nordvale Experience Server default to enviroment var TS_TDP_UserEmail")


            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_UserPassword_Label = Configuration_Group.AddControl( _
                TS_TDP_UserPassword_LabelID, controlTypeUpload, "User Password :", controlAlignUpload, controlOptionsUpload,
                "User Password for use on the Nordvale Experience Server default to enviroment var TS_TDP_UserPassword")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Textbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_UserPassword_Text = Configuration_Group.AddControl( _
                TS_TDP_UserPassword_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "User Password for use on the Nordvale Experience Server default to enviroment var TS_TDP_UserPassword")


            Dim lControlTypeButton As Integer
            Dim lControlAlignButton As Integer

            lControlTypeButton = swPropertyManagerPageControlType_e.swControlType_Button
            lControlAlignButton = swPropertyManagerPageControlLeftAlign_e.swControlAlign_DoubleIndent

            ' Labelled "Sign In" on the page; it is double-indented under the three sign-in fields
            ' and has ID 22.
            TS_TDP_Refresh_Button = Configuration_Group.AddControl( _
                TS_TDP_Refresh_ButtonID, lControlTypeButton, "Sign In", lControlAlignButton, controlOptionsUpload,
                "Refresh Project & Cnnfig lists")

            'Project
            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_Project_Label = Configuration_Group.AddControl( _
                TS_TDP_Project_LabelID, controlTypeUpload, "Project :", controlAlignUpload, controlOptionsUpload,
                "Nordvale Experience Server Project to which data is upload default to enviroment var TS_TDP_Folder")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Textbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_Project_Text = Configuration_Group.AddControl( _
                TS_TDP_Project_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "Nordvale Experience Server Project to which data is upload default to enviroment var TS_TDP_Folder")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Listbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            ' The project list sits below the project text box, which SetDefaults fills with the
            ' selected project's description.
            TS_TDP_Project_List = Configuration_Group.AddControl( _
                TS_TDP_Project_ListID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload, _
                "Nordvale Experience Server Project to which data is upload default to enviroment var TS_TDP_Folder")

            ' Height is set on each of the three list boxes right after it is created, so that it
            ' applies to that control.
            TS_TDP_Project_List.Height = 50

            'Config
            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_Config_Label = Configuration_Group.AddControl( _
                TS_TDP_Config_LabelID, controlTypeUpload, "Config :", controlAlignUpload, controlOptionsUpload,
                "Nordvale Experience Server Config to use on uploaded data default to enviroment var TS_TDP_Config")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Textbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_Config_Text = Configuration_Group.AddControl( _
                TS_TDP_Config_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "Nordvale Experience Server to use on uploaded data default to enviroment var TS_TDP_Config")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Listbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_Config_List = Configuration_Group.AddControl( _
                TS_TDP_Config_ListID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "Nordvale Experience Server Config to use on uploaded data default to enviroment var TS_TDP_Config")

            TS_TDP_Config_List.Height = 50

            ' Output Types
            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_OutputTypes_Label = Configuration_Group.AddControl(
            TS_TDP_OutputTypes_LabelID, controlTypeUpload, "Additional Output Types :", controlAlignUpload, controlOptionsUpload,
            "Additional output types to store in Nordvale Experience Server for uploaded data")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Listbox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            ' This list box gets the same height as the others, plus a Style value set just after.
            TS_TDP_OutputTypes_List = Configuration_Group.AddControl( _
                TS_TDP_OutputTypes_ListID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload, _
            "Additional output types to store in Nordvale Experience Server for uploaded data")

            TS_TDP_OutputTypes_List.Height = 50
            TS_TDP_OutputTypes_List.Style = 4

            'Clear/Select Button
            Dim lControlTypeClearSelect As Integer
            Dim lControlAlignClearSelect As Integer

            lControlTypeClearSelect = swPropertyManagerPageControlType_e.swControlType_Button
            lControlAlignClearSelect = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            ' Clear All and Select All share the button type and indent alignment set just above.
            TS_TDP_OutputTypesClear_Button = Configuration_Group.AddControl( _
                TS_TDP_OutputTypesClear_ButtonID, lControlTypeClearSelect, "Clear All", lControlAlignClearSelect, controlOptionsUpload,
                "Clears Select Output Types")

            TS_TDP_OutputTypesSelectAll_Button = Configuration_Group.AddControl( _
                TS_TDP_OutputTypesSelectAll_ButtonID, lControlTypeClearSelect, "Select All", lControlAlignClearSelect, controlOptionsUpload,
                "Select All Output Types")

            ' Upload Type
            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_UploadType_Label = Configuration_Group.AddControl( _
            TS_TDP_UploadType_LabelID, controlTypeUpload, "UploadType :", controlAlignUpload, controlOptionsUpload,
            "Type of upload to use default to enviroment var TS_TDP_UploadType")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Combobox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_UploadType_Text = Configuration_Group.AddControl( _
                TS_TDP_UploadType_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "Type of upload to use default to enviroment var TS_TDP_UploadType")

            ' The combo box items come from TS_TDP_UploadTypes in array order, so item index i is
            ' TS_TDP_UploadTypes(i).
            TS_TDP_UploadType_Text.AddItems(TS_TDP_UploadTypes)
            ' Index 1 selects TS_TDP_UploadTypes(1), "INTERMEDIATE", as the starting choice.
            TS_TDP_UploadType_Text.CurrentSelection = 1

            ' A stored upload type is left untouched; only an empty one takes the combo box
            ' default, so an empty setting becomes "INTERMEDIATE".
            If SwAddin.TS_TDP_UploadType = "" Then
                SwAddin.TS_TDP_UploadType = TS_TDP_UploadTypes(TS_TDP_UploadType_Text.CurrentSelection)
            End If

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Label
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_LeftEdge

            TS_TDP_ConvType_Label = Configuration_Group.AddControl( _
                TS_TDP_ConvType_LabelID, controlTypeUpload, "Conversion Type :", controlAlignUpload, controlOptionsUpload,
                "Type of conversion to use default to enviroment var TS_TDP_ConvType")

            controlTypeUpload = swPropertyManagerPageControlType_e.swControlType_Combobox
            controlAlignUpload = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

            TS_TDP_ConvType_Text = Configuration_Group.AddControl( _
                TS_TDP_ConvType_TextID, controlTypeUpload, "", controlAlignUpload, controlOptionsUpload,
                "Type of conversion to use default to enviroment var TS_TDP_ConvType")

            TS_TDP_ConvType_Text.AddItems(TS_TDP_ConvTypes)
            ' TS_TDP_NumConvTypes is 5, so the default index is 4, the last entry,
            ' "PARASOLID_TRANS_DELETE".
            TS_TDP_ConvType_Text.CurrentSelection = TS_TDP_NumConvTypes - 1

            ' As with the upload type, only an empty stored conversion type is replaced by that
            ' default.
            If SwAddin.TS_TDP_ConvType = "" Then
                SwAddin.TS_TDP_ConvType = TS_TDP_ConvTypes(TS_TDP_ConvType_Text.CurrentSelection)
            End If

        Catch e As Exception
            ' The failure is only written to the console; nothing is shown to the user.
            Console.WriteLine(e.Message)
        End Try

    End Sub ' Sub AddControls()

    ''' <summary>
    ''' Copies the shared SwAddin settings and the shared lists into the controls; it uses controls
    ''' that AddControls created, so it has to run after Init.
    ''' </summary>
    Public Sub SetDefaults()

        ' enviroment vars
        TS_TDP_ServerUrl_Text.Text = SwAddin.TS_TDP_ServerUrl
        TS_TDP_UserEmail_Text.Text = SwAddin.TS_TDP_UserEmail

        ' The stored password is never copied into the box; when one is set the box shows eight
        ' asterisks, and when none is set the box keeps whatever it held.
        If SwAddin.TS_TDP_UserPassword <> "" Then
            TS_TDP_UserPassword_Text.Text = "********"
        End If


        'set projects
        Dim i As Integer

        ' Rebuilds the list from scratch so repeated calls do not duplicate rows; list row i stays
        ' aligned with entry i of the three project lists.
        TS_TDP_Project_List.Clear()

        For i = 0 To TS_TDP_ProjectName.Count - 1

            TS_TDP_Project_List.AddItems(TS_TDP_ProjectName(i))

            ' Selects the row whose ID equals the stored project ID and shows that project's
            ' description; when no stored ID is set, nothing is selected in this loop.
            If SwAddin.TS_TDP_ProjectId IsNot Nothing And TS_TDP_ProjectID(i) = SwAddin.TS_TDP_ProjectId Then
                TS_TDP_Project_List.SetSelectedItem(i, True)
                TS_TDP_Project_Text.Text = TS_TDP_ProjectDescription(i)
            End If

        Next

        ' With no stored project and at least one project available, a default is chosen instead;
        ' the Count check keeps TS_TDP_ProjectID(index) from being read on an empty list.
        If SwAddin.TS_TDP_ProjectId Is Nothing And TS_TDP_ProjectName.Count > 0 Then

            Dim index As Integer = 0

            ' Only the folder names "Common" and "Self" are searched for by project name; with
            ' names {"Alpha","Common"} and "Common" stored, index becomes 1, and any other stored
            ' folder leaves index at 0.
            If SwAddin.TS_TDP_DefaultFolder = "Common" Then
                index = TS_TDP_ProjectName.FindIndex(Function(value) value = SwAddin.TS_TDP_DefaultFolder)
            End If

            If SwAddin.TS_TDP_DefaultFolder = "Self" Then
                index = TS_TDP_ProjectName.FindIndex(Function(value) value = SwAddin.TS_TDP_DefaultFolder)
            End If

            ' FindIndex gives -1 when the named project is absent, so the first project is used
            ' instead.
            If index < 0 Then
                index = 0
            End If

            TS_TDP_Project_List.SetSelectedItem(index, True)

            ' The chosen ID is written back to SwAddin, so later calls take the matching branch
            ' above and Show finds the same project.
            SwAddin.TS_TDP_ProjectId = TS_TDP_ProjectID(index)
            TS_TDP_Project_Text.Text = TS_TDP_ProjectDescription(index)

        End If

        'set Configs
        TS_TDP_Config_List.Clear()

        For i = 0 To TS_TDP_ConfigName.Count - 1

            TS_TDP_Config_List.AddItems(TS_TDP_ConfigName(i))

            If SwAddin.TS_TDP_ConfigId IsNot Nothing And TS_TDP_ConfigID(i) = SwAddin.TS_TDP_ConfigId Then
                TS_TDP_Config_List.SetSelectedItem(i, True)
                TS_TDP_Config_Text.Text = TS_TDP_ConfigDescription(i)
            End If

        Next

        ' Unlike projects, a config chosen by default is not written back to SwAddin; if no config
        ' is named "Default", nothing is selected and the description box is left as it was.
        If SwAddin.TS_TDP_ConfigId Is Nothing Then
            Dim index As Integer = TS_TDP_ConfigName.FindIndex(Function(value) value = "Default")

            If index >= 0 Then
                TS_TDP_Config_List.SetSelectedItem(index, True)
                TS_TDP_Config_Text.Text = TS_TDP_ConfigDescription(index)
            End If
        End If

        ' The output-types list is tested for Nothing, so a run in which AddControls stopped
        ' before creating it skips this block.
        If Not TS_TDP_OutputTypes_List Is Nothing Then
            TS_TDP_OutputTypes_List.Clear()

            For i = 0 To TS_TDP_OutputTypesName.Count - 1
                TS_TDP_OutputTypes_List.AddItems(TS_TDP_OutputTypesName(i))
            Next
        End If

        ' When no entry matches the stored type, the selection stays where it was, which on a
        ' fresh page is the default set in AddControls.
        If SwAddin.TS_TDP_UploadType <> "" Then
            For i = 0 To TS_TDP_NumUploadTypes - 1
                If SwAddin.TS_TDP_UploadType = TS_TDP_UploadTypes(i) Then
                    TS_TDP_UploadType_Text.CurrentSelection = i
                End If
            Next
        End If

        If SwAddin.TS_TDP_ConvType <> "" Then
            ' The loop is bounded by TS_TDP_NumConvTypes, which equals the five entries of
            ' TS_TDP_ConvTypes.
            For i = 0 To TS_TDP_NumConvTypes - 1
                If SwAddin.TS_TDP_ConvType = TS_TDP_ConvTypes(i) Then
                    TS_TDP_ConvType_Text.CurrentSelection = i
                End If
            Next
        End If


        'Should we read the Motion workflow XML to extract the state variables and put in the UI 
        TS_TDP_ReadMotion_Button.Checked = SwAddin.TS_TDP_ReadMotion

        ' Both checkboxes created in every run mirror the Boolean settings stored on SwAddin.
        TS_TDP_WaitForUpload_Button.Checked = SwAddin.TS_TDP_WaitForUpload

        ' This branch runs only when the diagnostic checkboxes were created; Copy is set inside it
        ' without its own test because it is created together with Delete TDP.
        If Not TS_TDP_DeleteTDP_Button Is Nothing Then

            TS_TDP_DeleteTDP_Button.Checked = SwAddin.TS_TDP_DeleteTDP

            TS_TDP_Copy_Button.Checked = SwAddin.TS_TDP_Copy

        End If

    End Sub


End Class
