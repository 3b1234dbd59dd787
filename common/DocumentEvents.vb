Imports SolidWorks.Interop.sldworks

' The application and document events of an add-in: compiled into both add-ins.

Partial Public Class SwAddin
    Private activeDocChangeHandler As SldWorks.ActiveDocChangeNotifyEventHandler
    Private documentLoadHandler As SldWorks.DocumentLoadNotify2EventHandler
    Private fileNewHandler As SldWorks.FileNewNotify2EventHandler
    Private activeModelDocChangeHandler As SldWorks.ActiveModelDocChangeNotifyEventHandler
    Private fileOpenPostHandler As SldWorks.FileOpenPostNotifyEventHandler

    ''' <summary>
    ''' Hooks the application events to the SldWorks_* functions
    ''' </summary>
    Public Sub AttachSWEvents()
        activeDocChangeHandler = AddressOf SldWorks_ActiveDocChangeNotify
        documentLoadHandler = AddressOf SldWorks_DocumentLoadNotify2
        fileNewHandler = AddressOf SldWorks_FileNewNotify2
        activeModelDocChangeHandler = AddressOf SldWorks_ActiveModelDocChangeNotify
        fileOpenPostHandler = AddressOf SldWorks_FileOpenPostNotify
        AddHandler iSwApp.ActiveDocChangeNotify, activeDocChangeHandler
        AddHandler iSwApp.DocumentLoadNotify2, documentLoadHandler
        AddHandler iSwApp.FileNewNotify2, fileNewHandler
        AddHandler iSwApp.ActiveModelDocChangeNotify, activeModelDocChangeHandler
        AddHandler iSwApp.FileOpenPostNotify, fileOpenPostHandler
    End Sub

    Public Sub DetachSWEvents()
        RemoveHandler iSwApp.ActiveDocChangeNotify, activeDocChangeHandler
        RemoveHandler iSwApp.DocumentLoadNotify2, documentLoadHandler
        RemoveHandler iSwApp.FileNewNotify2, fileNewHandler
        RemoveHandler iSwApp.ActiveModelDocChangeNotify, activeModelDocChangeHandler
        RemoveHandler iSwApp.FileOpenPostNotify, fileOpenPostHandler
    End Sub
End Class

''' <summary>
''' Listens to one open document: when it is destroyed, its handler detaches and the document
''' leaves the add-in's table of open documents.
''' </summary>
Public Class DocumentEventHandler
    Protected iSwApp As SldWorks
    Protected userAddin As SwAddin
    Protected document As ModelDoc2

    Public Sub Init(ByVal sw As SldWorks, ByVal addin As SwAddin, ByVal model As ModelDoc2)
        iSwApp = sw
        userAddin = addin
        document = model
    End Sub

    Public Function AttachEventHandlers() As Boolean
        AddHandler document.DestroyNotify2, AddressOf OnDestroy
        ConnectModelViews()
        Return True
    End Function

    Public Function DetachEventHandlers() As Boolean
        RemoveHandler document.DestroyNotify2, AddressOf OnDestroy
        userAddin.DetachModelEventHandler(document)
        Return True
    End Function

    ''' <summary>
    ''' The add-in listens to no events of the document's model views.
    ''' </summary>
    Public Sub ConnectModelViews()
    End Sub

    Private Sub OnDestroy(ByVal destroyType As Integer)
        DetachEventHandlers()
    End Sub
End Class

Public Class PartEventHandler
    Inherits DocumentEventHandler
End Class

Public Class AssemblyEventHandler
    Inherits DocumentEventHandler
End Class

Public Class DrawingEventHandler
    Inherits DocumentEventHandler
End Class
