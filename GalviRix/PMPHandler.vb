Option Compare Text

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

''' <summary>
''' Handles the events of the SW->JT and JT->SW options page.
''' </summary>
Public Class PMPHandler
    Implements PropertyManagerPage2Handler9

    ''' <summary>
    ''' Stored by Init together with userAddin; the handlers below work only through shared members
    ''' of SwAddin and UserPMPage.
    ''' </summary>
    Private iSwApp As SldWorks
    Private userAddin As SwAddin

    Public Sub Init(ByVal sw As SldWorks, ByVal addin As SwAddin)
        iSwApp = sw
        userAddin = addin
    End Sub

    ' A selected configuration shows its description
    Public Sub OnListboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged
        ' Item is the row in the page list, which both ShowPMP methods fill in configNameArr
        ' order, so it indexes the parallel configDescArr directly.
        UserPMPage.text1.Text = SwAddin.configDescArr(Item)
    End Sub

    ' OK makes the selected configuration the current one of the page's direction and saves it
    Public Sub OnClose(ByVal Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose
        ' Cancel or any other close reason leaves both current configurations and the file
        ' untouched.
        If Reason <> swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay Then
            Return
        End If
        Dim configuration As String = SwAddin.configNameArr(UserPMPage.configurationList.CurrentSelection)
        ' sw_jt is set by whichever ShowPMP method opened the page, so the choice goes to that
        ' direction only.
        If SwAddin.sw_jt Then
            SwAddin.sw_jt_CurrentConfiguration = configuration
        Else
            SwAddin.jt_sw_CurrentConfiguration = configuration
        End If
        ' Overwrites the whole file with only the name, and both ShowPMP methods read just its
        ' first line, so the last choice from either direction is preselected for both.
        System.IO.File.WriteAllText(SwAddin.configFileName, configuration & vbCrLf)
    End Sub

    ''' <summary>
    ''' The page's other controls raise these events, and they have no effect.
    ''' </summary>
    Public Sub OnButtonPress(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress
    End Sub

    Public Sub OnCheckboxCheck(ByVal Id As Integer, ByVal Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck
    End Sub

    Public Sub OnComboboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged
    End Sub

    Public Sub OnTextboxChanged(ByVal Id As Integer, ByVal Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged
    End Sub
End Class
