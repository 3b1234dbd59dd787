' Stand-in for the SolidWorks API's published interfaces, constants, motion study manager and
' add-in tools (SolidWorks.Interop.swpublished, .swconst, .swmotionstudy, SolidWorksTools): only
' what the two add-ins call. SolidWorks itself is not rebuilt here.

Namespace Interop.swpublished
    ''' <summary>What SolidWorks calls on an add-in when it loads and unloads it.</summary>
    Public Interface SwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface

    ''' <summary>The events a property manager page raises on its handler.</summary>
    Public Interface PropertyManagerPage2Handler9
        ''' <summary>
        ''' SolidWorks also calls AfterClose on its handlers once the page is gone; this interface
        ''' has no such member, so handlers here see only OnClose.
        ''' </summary>
        Sub OnClose(ByVal Reason As Integer)
        Sub OnButtonPress(ByVal Id As Integer)
        Sub OnCheckboxCheck(ByVal Id As Integer, ByVal Checked As Boolean)
        Sub OnComboboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer)
        Sub OnListboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer)
        Sub OnTextboxChanged(ByVal Id As Integer, ByVal Text As String)
    End Interface
End Namespace

Namespace Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    Public Enum swCommandItemType_e
        swMenuItem = 1
        swToolbarItem = 2
    End Enum

    Public Enum swCommandTabButtonTextDisplay_e
        swCommandTabButton_TextHorizontal = 1
    End Enum

    Public Enum swMessageBoxIcon_e
        swMbWarning = 1
        swMbInformation = 2
    End Enum

    Public Enum swMessageBoxBtn_e
        swMbOk = 1
    End Enum

    Public Enum swPropertyManagerPageOptions_e
        swPropertyManagerOptions_OkayButton = 1
        swPropertyManagerOptions_CancelButton = 2
    End Enum

    Public Enum swPropertyManagerPageCloseReasons_e
        swPropertyManagerPageClose_Okay = 1
        swPropertyManagerPageClose_Cancel = 2
    End Enum

    Public Enum swPropertyManagerPageControlType_e
        swControlType_Label = 1
        swControlType_Checkbox = 2
        swControlType_Button = 3
        swControlType_Textbox = 5
        swControlType_Listbox = 6
        swControlType_Combobox = 7
    End Enum

    Public Enum swPropertyManagerPageControlLeftAlign_e
        swControlAlign_LeftEdge = 1
        swControlAlign_Indent = 2
        swControlAlign_DoubleIndent = 3
    End Enum

    Public Enum swAddControlOptions_e
        swControlOptions_Visible = 1
        swControlOptions_Enabled = 2
    End Enum

    Public Enum swAddGroupBoxOptions_e
        swGroupBoxOptions_Visible = 4
    End Enum
End Namespace

Namespace Interop.swmotionstudy
    ''' <summary>A stand-in document has no motion studies.</summary>
    Public Class MotionStudyManager
        Public Function GetMotionStudyCount() As Integer
            Return 0
        End Function

        Public Function GetMotionStudyNames() As Object
            Return New String() {}
        End Function
    End Class
End Namespace

Namespace Global.SolidWorksTools
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SwAddinAttribute
        Inherits Attribute
        Public Property Description As String
        Public Property Title As String
        Public Property LoadAtStartup As Boolean
    End Class
End Namespace

Namespace Global.SolidWorksTools.File
    ''' <summary>Writes embedded bitmaps to files for the command groups' icons.</summary>
    Public Class BitmapHandler
        Implements IDisposable
        Private ReadOnly files As New List(Of String)

        Public Function CreateFileFromResourceBitmap(ByVal name As String, ByVal assembly As System.Reflection.Assembly) As String
            Using resource As Stream = assembly.GetManifestResourceStream(name)
                If resource Is Nothing Then
                    Throw New ArgumentException("No embedded bitmap " & name)
                End If
                Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & "_" & name)
                Using output As FileStream = System.IO.File.Create(fileName)
                    resource.CopyTo(output)
                End Using
                files.Add(fileName)
                Return fileName
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each fileName As String In files
                System.IO.File.Delete(fileName)
            Next
            files.Clear()
        End Sub
    End Class
End Namespace
