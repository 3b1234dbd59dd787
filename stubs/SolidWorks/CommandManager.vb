' Stand-in for the SolidWorks command manager (SolidWorks.Interop.sldworks): the command groups,
' items and tabs that an add-in adds, kept so that the host can list and run them.

Namespace Interop.sldworks
    Public Interface ICommandManager
        Function GetGroupDataFromRegistry(ByVal UserID As Integer, ByRef IDs As Object) As Boolean
        Function CreateCommandGroup2(ByVal UserID As Integer, ByVal Title As String, ByVal ToolTip As String, ByVal Hint As String, ByVal Position As Integer, ByVal IgnorePreviousVersion As Boolean, ByRef Errors As Integer) As CommandGroup
        Function GetCommandTab(ByVal DocType As Integer, ByVal Name As String) As CommandTab
        Function AddCommandTab(ByVal DocType As Integer, ByVal Name As String) As CommandTab
        Function RemoveCommandTab(ByVal Tab As Object) As Boolean
        Function RemoveCommandGroup(ByVal UserID As Integer) As Boolean
    End Interface

    Public Class CommandManager
        Implements ICommandManager
        Public ReadOnly Groups As New List(Of CommandGroup)
        Private ReadOnly tabs As New List(Of CommandTab)

        ''' <summary>The stand-in keeps no registry of earlier sessions' groups.</summary>
        Public Function GetGroupDataFromRegistry(ByVal UserID As Integer, ByRef IDs As Object) As Boolean Implements ICommandManager.GetGroupDataFromRegistry
            IDs = Nothing
            Return False
        End Function

        ''' <summary>
        ''' ToolTip, Hint, Position and IgnorePreviousVersion are ignored, and Errors is always 0.
        ''' SolidWorks uses these arguments and reports failures through Errors.
        ''' </summary>
        Public Function CreateCommandGroup2(ByVal UserID As Integer, ByVal Title As String, ByVal ToolTip As String, ByVal Hint As String, ByVal Position As Integer, ByVal IgnorePreviousVersion As Boolean, ByRef Errors As Integer) As CommandGroup Implements ICommandManager.CreateCommandGroup2
            RemoveCommandGroup(UserID)
            Dim group As New CommandGroup With {.UserID = UserID, .Title = Title, .ToolbarId = UserID + 1}
            Groups.Add(group)
            Errors = 0
            Return group
        End Function

        Public Function GetCommandTab(ByVal DocType As Integer, ByVal Name As String) As CommandTab Implements ICommandManager.GetCommandTab
            Return tabs.Find(Function(t) t.DocType = DocType AndAlso t.Name = Name)
        End Function

        Public Function AddCommandTab(ByVal DocType As Integer, ByVal Name As String) As CommandTab Implements ICommandManager.AddCommandTab
            Dim tab As New CommandTab With {.DocType = DocType, .Name = Name}
            tabs.Add(tab)
            Return tab
        End Function

        Public Function RemoveCommandTab(ByVal Tab As Object) As Boolean Implements ICommandManager.RemoveCommandTab
            Return tabs.Remove(Tab)
        End Function

        Public Function RemoveCommandGroup(ByVal UserID As Integer) As Boolean Implements ICommandManager.RemoveCommandGroup
            Return Groups.RemoveAll(Function(g) g.UserID = UserID) > 0
        End Function
    End Class

    Public Interface ICommandGroup
        Property LargeIconList As Object
        Property SmallIconList As Object
        Property LargeMainIcon As Object
        Property SmallMainIcon As Object
        Property HasToolbar As Boolean
        Property HasMenu As Boolean
        ReadOnly Property ToolbarId As Integer
        ReadOnly Property CommandID(ByVal Index As Integer) As Integer
        Function AddCommandItem2(ByVal Name As String, ByVal Position As Integer, ByVal HintString As String, ByVal ToolTip As String, ByVal ImageListIndex As Integer, ByVal CallbackFunction As String, ByVal EnableMethod As String, ByVal UserID As Integer, ByVal MenuTBOption As Integer) As Integer
        Function Activate() As Boolean
    End Interface

    Public Class CommandGroup
        Implements ICommandGroup
        Public UserID As Integer
        Public Title As String
        Public Active As Boolean
        Public ReadOnly Items As New List(Of CommandItem)
        Public Property LargeIconList As Object Implements ICommandGroup.LargeIconList
        Public Property SmallIconList As Object Implements ICommandGroup.SmallIconList
        Public Property LargeMainIcon As Object Implements ICommandGroup.LargeMainIcon
        Public Property SmallMainIcon As Object Implements ICommandGroup.SmallMainIcon
        Public Property HasToolbar As Boolean Implements ICommandGroup.HasToolbar
        Public Property HasMenu As Boolean Implements ICommandGroup.HasMenu
        Public Property ToolbarId As Integer Implements ICommandGroup.ToolbarId

        ''' <summary>The ID of the item that AddCommandItem2 gave the index Index.</summary>
        Public ReadOnly Property CommandID(ByVal Index As Integer) As Integer Implements ICommandGroup.CommandID
            Get
                ' Here a fixed formula stands in for the IDs SolidWorks assigns. UserID 5 gives
                ' ToolbarId 6, and index 0 then gives 601.
                Return ToolbarId * 100 + Index + 1
            End Get
        End Property

        ''' <summary>
        ''' Position, HintString, ToolTip, ImageListIndex, UserID and MenuTBOption are dropped; only
        ''' the name and the two method names are kept.
        ''' </summary>
        Public Function AddCommandItem2(ByVal Name As String, ByVal Position As Integer, ByVal HintString As String, ByVal ToolTip As String, ByVal ImageListIndex As Integer, ByVal CallbackFunction As String, ByVal EnableMethod As String, ByVal UserID As Integer, ByVal MenuTBOption As Integer) As Integer Implements ICommandGroup.AddCommandItem2
            Items.Add(New CommandItem With {.Name = Name, .Callback = CallbackFunction, .EnableMethod = EnableMethod})
            Return Items.Count - 1
        End Function

        ''' <summary>
        ''' Only sets the flag; no menu or toolbar appears, unlike in SolidWorks.
        ''' </summary>
        Public Function Activate() As Boolean Implements ICommandGroup.Activate
            Active = True
            Return True
        End Function
    End Class

    ''' <summary>A menu command: its name and the add-in methods it calls.</summary>
    Public Class CommandItem
        Public Name As String
        Public Callback As String
        Public EnableMethod As String
    End Class

    Public Interface ICommandTab
        Function AddCommandTabBox() As CommandTabBox
        Function AddSeparator(ByVal Box As Object, ByVal ID As Integer) As Boolean
    End Interface

    Public Class CommandTab
        Implements ICommandTab
        Public DocType As Integer
        Public Name As String
        Public ReadOnly Boxes As New List(Of CommandTabBox)

        Public Function AddCommandTabBox() As CommandTabBox Implements ICommandTab.AddCommandTabBox
            Dim box As New CommandTabBox
            Boxes.Add(box)
            Return box
        End Function

        ''' <summary>
        ''' Adds no separator, unlike SolidWorks; it only reports whether Box belongs to this tab.
        ''' </summary>
        Public Function AddSeparator(ByVal Box As Object, ByVal ID As Integer) As Boolean Implements ICommandTab.AddSeparator
            Return Boxes.Contains(Box)
        End Function
    End Class

    Public Interface ICommandTabBox
        Function AddCommands(ByVal CommandIDs As Object, ByVal TextDisplayStyles As Object) As Boolean
    End Interface

    Public Class CommandTabBox
        Implements ICommandTabBox
        Public ReadOnly CommandIDs As New List(Of Integer)

        ''' <summary>
        ''' TextDisplayStyles is ignored.
        ''' </summary>
        Public Function AddCommands(ByVal CommandIDs As Object, ByVal TextDisplayStyles As Object) As Boolean Implements ICommandTabBox.AddCommands
            Me.CommandIDs.AddRange(CType(CommandIDs, Integer()))
            Return True
        End Function
    End Class
End Namespace
