Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

''' <summary>
''' Handles the events of the options page: each control, told apart by its ID on UserTDPage, sets
''' the add-in's upload settings; OK saves them.
''' </summary>
Public Class TDPageHandler
    Implements PropertyManagerPage2Handler9

    ''' <summary>
    ''' Set once by Init, which has to run before the page raises events, because OnButtonPress
    ''' calls into userAddin and page.
    ''' </summary>
    Dim iSwApp As SldWorks
    Dim userAddin As SwAddin
    Dim page As UserTDPage

    Public Sub Init(ByVal sw As SldWorks, ByVal addin As SwAddin, ByVal thePage As UserTDPage)
        iSwApp = sw
        userAddin = addin
        page = thePage
    End Sub

    ''' <summary>
    ''' Each edit goes straight into SwAddin's shared settings, reached through the class rather
    ''' than userAddin. An Id that matches none of the three text boxes is ignored.
    ''' </summary>
    Public Sub OnTextboxChanged(ByVal Id As Integer, ByVal Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged
        If Id = UserTDPage.TS_TDP_ServerUrl_TextID Then
            SwAddin.TS_TDP_ServerUrl = Text
        ElseIf Id = UserTDPage.TS_TDP_UserEmail_TextID Then
            SwAddin.TS_TDP_UserEmail = Text
        ElseIf Id = UserTDPage.TS_TDP_UserPassword_TextID Then
            SwAddin.TS_TDP_UserPassword = Text
        End If
    End Sub

    Public Sub OnButtonPress(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress
        Dim i As Integer
        ' Refresh asks the add-in for the server's projects and configs, and only then has the
        ' page reset its controls with SetDefaults.
        If Id = UserTDPage.TS_TDP_Refresh_ButtonID Then
            Call userAddin.TSC_UploadTdpToServer_GetProjectsAndConfigs()
            page.SetDefaults()
        ElseIf Id = UserTDPage.TS_TDP_OutputTypesClear_ButtonID Or Id = UserTDPage.TS_TDP_OutputTypesSelectAll_ButtonID Then
            For i = 0 To UserTDPage.TS_TDP_OutputTypesName.Count - 1
                UserTDPage.TS_TDP_OutputTypes_List.SetSelectedItem(i, Id = UserTDPage.TS_TDP_OutputTypesSelectAll_ButtonID)
            Next
            ' The selection was changed from code here, so the setting is rebuilt from it
            ' explicitly.
            SetOutputTypes()
        End If
    End Sub

    Public Sub OnListboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged
        If Id = UserTDPage.TS_TDP_Project_ListID Then
            ' Item indexes the parallel collections TS_TDP_ProjectID and
            ' TS_TDP_ProjectDescription, which must follow the list's item order. The config pair
            ' below follows the same rule.
            SwAddin.TS_TDP_ProjectId = UserTDPage.TS_TDP_ProjectID(Item)
            UserTDPage.TS_TDP_Project_Text.Text = UserTDPage.TS_TDP_ProjectDescription(Item)
        ElseIf Id = UserTDPage.TS_TDP_Config_ListID Then
            SwAddin.TS_TDP_ConfigId = UserTDPage.TS_TDP_ConfigID(Item)
            UserTDPage.TS_TDP_Config_Text.Text = UserTDPage.TS_TDP_ConfigDescription(Item)
        ElseIf Id = UserTDPage.TS_TDP_OutputTypes_ListID Then
            SetOutputTypes()
        End If
    End Sub

    ' Each selected output type follows the config on the upload's command line, after a space
    Private Sub SetOutputTypes()
        ' The setting is rebuilt from scratch on every change. With items 0 and 2 selected and
        ' names A, B, C, the result is " A C", leading space included. No selection leaves an
        ' empty string.
        SwAddin.TS_TDP_OutputTypes = ""
        For Each i As Short In UserTDPage.TS_TDP_OutputTypes_List.GetSelectedItems()
            SwAddin.TS_TDP_OutputTypes = SwAddin.TS_TDP_OutputTypes & " " & UserTDPage.TS_TDP_OutputTypesName(i)
        Next
    End Sub

    Public Sub OnComboboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged
        ' Item indexes TS_TDP_UploadTypes or TS_TDP_ConvTypes, and the setting stores the listed
        ' value, not the index.
        If Id = UserTDPage.TS_TDP_UploadType_TextID Then
            SwAddin.TS_TDP_UploadType = UserTDPage.TS_TDP_UploadTypes(Item)
        ElseIf Id = UserTDPage.TS_TDP_ConvType_TextID Then
            SwAddin.TS_TDP_ConvType = UserTDPage.TS_TDP_ConvTypes(Item)
        End If
    End Sub

    Public Sub OnCheckboxCheck(ByVal Id As Integer, ByVal Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck
        ' The settings hold 1 or 0 rather than a Boolean. An unknown Id changes nothing.
        Dim value As Integer = If(Checked, 1, 0)
        Select Case Id
            Case UserTDPage.ReadMotionbuttonID
                SwAddin.TS_TDP_ReadMotion = value
            Case UserTDPage.WaitForUploadbuttonID
                SwAddin.TS_TDP_WaitForUpload = value
            Case UserTDPage.DeleteTDPbuttonID
                SwAddin.TS_TDP_DeleteTDP = value
            Case UserTDPage.CopybuttonID
                SwAddin.TS_TDP_Copy = value
        End Select
    End Sub

    Public Sub OnClose(ByVal Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose
        ' Only OK sends the settings to the server. The handlers above have already written
        ' SwAddin's settings, so Cancel skips the save but leaves those values in place.
        If Reason = swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay Then
            SwAddin.TSC_UploadTdpToServer_PutServer()
        End If
    End Sub
End Class
