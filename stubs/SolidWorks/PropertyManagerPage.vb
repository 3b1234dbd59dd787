' Stand-in for the SolidWorks property manager pages (SolidWorks.Interop.sldworks): a page, its tab,
' group box and controls. The controls keep their values; the host's commands change them as a user
' would and raise the page handler's events.

Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

Namespace Interop.sldworks
    Public Class PropertyManagerPage2
        Private ReadOnly app As SldWorks
        Private ReadOnly handler As PropertyManagerPage2Handler9
        Public Property Title As String
        Public ReadOnly Controls As New List(Of PropertyManagerPageControl)

        Friend Sub New(ByVal app As SldWorks, ByVal title As String, ByVal handler As PropertyManagerPage2Handler9)
            Me.app = app
            Me.Title = title
            Me.handler = handler
        End Sub

        ''' <summary>
        ''' Only makes this the host's active page and returns 0; unlike SolidWorks, nothing is
        ''' displayed.
        ''' </summary>
        Public Function Show() As Integer
            app.ActivePage = Me
            Return 0
        End Function

        ''' <summary>
        ''' All arguments are ignored and the tab is not kept; each call gives a new tab bound to
        ''' this page.
        ''' </summary>
        Public Function AddTab(ByVal Id As Integer, ByVal Caption As String, ByVal IconPath As String, ByVal Options As Integer) As PropertyManagerPageTab
            Return New PropertyManagerPageTab(Me)
        End Function

        ''' <summary>A control that a user sees: one in a group box added without the visible
        ''' option is not shown.</summary>
        Public Function Control(ByVal id As Integer) As PropertyManagerPageControl
            Dim found = Controls.Find(Function(c) c.Id = id AndAlso c.Shown)
            If found Is Nothing Then Throw New ArgumentException("No control " & id)
            Return found
        End Function

        Public Sub SelectItem(ByVal id As Integer, ByVal item As Integer)
            Dim list = Control(id)
            If TypeOf list Is PropertyManagerPageCombobox Then
                CType(list, PropertyManagerPageCombobox).CurrentSelection = item
                handler.OnComboboxSelectionChanged(id, item)
            Else
                Dim listbox = CType(list, PropertyManagerPageListbox)
                listbox.SetSelectedItem(item, listbox.Style <> 4 OrElse Not listbox.Selected.Contains(item))
                handler.OnListboxSelectionChanged(id, item)
            End If
        End Sub

        Public Sub EnterText(ByVal id As Integer, ByVal text As String)
            CType(Control(id), PropertyManagerPageTextbox).Text = text
            handler.OnTextboxChanged(id, text)
        End Sub

        Public Sub Check(ByVal id As Integer, ByVal checked As Boolean)
            CType(Control(id), PropertyManagerPageCheckbox).Checked = checked
            handler.OnCheckboxCheck(id, checked)
        End Sub

        Public Sub Press(ByVal id As Integer)
            Call Control(id)
            handler.OnButtonPress(id)
        End Sub

        Public Sub Close(ByVal okay As Boolean)
            app.ActivePage = Nothing
            handler.OnClose(If(okay, swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay, swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Cancel))
        End Sub

        Public Function Describe() As List(Of String)
            Dim lines As New List(Of String) From {"page: " & Title}
            For Each c In Controls.Where(Function(control) control.Shown)
                lines.Add(String.Format("  {0,3} {1,-9} {2} {3}", c.Id, c.Kind, c.Caption, c.Value))
            Next
            Return lines
        End Function
    End Class

    Public Class PropertyManagerPageTab
        Private ReadOnly page As PropertyManagerPage2

        Friend Sub New(ByVal page As PropertyManagerPage2)
            Me.page = page
        End Sub

        Public Function AddGroupBox(ByVal Id As Integer, ByVal Caption As String, ByVal Options As Integer) As PropertyManagerPageGroup
            ' Only the visible bit of Options is read; Id and Caption are dropped.
            Return New PropertyManagerPageGroup(page) With {.Visible = (Options And swAddGroupBoxOptions_e.swGroupBoxOptions_Visible) <> 0}
        End Function
    End Class

    Public Class PropertyManagerPageGroup
        Private ReadOnly page As PropertyManagerPage2
        Public Property Expanded As Boolean
        Public Visible As Boolean

        Friend Sub New(ByVal page As PropertyManagerPage2)
            Me.page = page
        End Sub

        ''' <summary>
        ''' A control's visibility comes from its group box, not from swControlOptions_Visible as in
        ''' SolidWorks. LeftAlign, Options and Tip are ignored, and control types not listed give
        ''' Nothing.
        ''' </summary>
        Public Function AddControl(ByVal Id As Integer, ByVal ControlType As Integer, ByVal Caption As String, ByVal LeftAlign As Integer, ByVal Options As Integer, ByVal Tip As String) As Object
            Dim c As PropertyManagerPageControl
            Select Case CType(ControlType, swPropertyManagerPageControlType_e)
                Case swPropertyManagerPageControlType_e.swControlType_Label : c = New PropertyManagerPageLabel
                Case swPropertyManagerPageControlType_e.swControlType_Checkbox : c = New PropertyManagerPageCheckbox
                Case swPropertyManagerPageControlType_e.swControlType_Button : c = New PropertyManagerPageButton
                Case swPropertyManagerPageControlType_e.swControlType_Textbox : c = New PropertyManagerPageTextbox
                Case swPropertyManagerPageControlType_e.swControlType_Listbox : c = New PropertyManagerPageListbox
                Case swPropertyManagerPageControlType_e.swControlType_Combobox : c = New PropertyManagerPageCombobox
                Case Else : Return Nothing
            End Select
            c.Id = Id
            c.Caption = Caption
            c.Shown = Visible
            page.Controls.Add(c)
            Return c
        End Function
    End Class

    Public MustInherit Class PropertyManagerPageControl
        Public Id As Integer
        Public Caption As String
        Public Shown As Boolean
        Public ReadOnly Property Kind As String
            Get
                Return Me.GetType().Name.Substring("PropertyManagerPage".Length).ToLower()
            End Get
        End Property
        Public Overridable Function Value() As String
            Return ""
        End Function
    End Class

    Public Class PropertyManagerPageLabel
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageButton
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageTextbox
        Inherits PropertyManagerPageControl
        Public Property Text As String

        Public Overrides Function Value() As String
            Return "[" & Text & "]"
        End Function
    End Class

    Public Class PropertyManagerPageCheckbox
        Inherits PropertyManagerPageControl
        Public Property Checked As Boolean

        Public Overrides Function Value() As String
            Return If(Checked, "[x]", "[ ]")
        End Function
    End Class

    ''' <summary>A list of items; a Style of 4 lets several be selected at once.</summary>
    Public Class PropertyManagerPageListbox
        Inherits PropertyManagerPageControl
        Public ReadOnly Items As New List(Of String)
        Public ReadOnly Selected As New List(Of Integer)
        Public Property Height As Integer
        Public Property Style As Integer

        Public Sub AddItems(ByVal Texts As Object)
            If TypeOf Texts Is String Then
                Items.Add(Texts)
            Else
                For Each text As String In Texts
                    Items.Add(text)
                Next
            End If
        End Sub

        Public Sub Clear()
            Items.Clear()
            Selected.Clear()
        End Sub

        Public Property CurrentSelection As Integer
            Get
                Return If(Selected.Count > 0, Selected(0), -1)
            End Get
            Set(ByVal item As Integer)
                SetSelectedItem(item, True)
            End Set
        End Property

        Public Function SetSelectedItem(ByVal Item As Integer, ByVal Selected As Boolean) As Boolean
            If Item < 0 OrElse Item >= Items.Count Then Return False
            If Style <> 4 Then Me.Selected.Clear()
            Me.Selected.Remove(Item)
            If Selected Then Me.Selected.Add(Item)
            Return True
        End Function

        Public Function GetSelectedItems() As Object
            Return Selected.OrderBy(Function(i) i).Select(Function(i) CShort(i)).ToArray()
        End Function

        Public Overrides Function Value() As String
            Return String.Join(" ", Items.Select(Function(text, i) String.Format("{0}{1}:{2}", If(Selected.Contains(i), "*", ""), i, text)))
        End Function
    End Class

    Public Class PropertyManagerPageCombobox
        Inherits PropertyManagerPageListbox
    End Class
End Namespace
