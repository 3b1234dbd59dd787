' Stand-in for SolidWorks (SolidWorks.Interop.sldworks): the application's members and events that
' the add-ins call, and behind them a small working SolidWorks that the host and the tests drive:
' open documents and the active one, the add-ins' callbacks, command managers, Save As and Open
' file types, and the page on show. A stand-in document file is text: a part or drawing holds its
' kind, an assembly one component path a line (relative to the file).

Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swmotionstudy

Namespace Interop.sldworks
    Public Class SldWorks
        Public Event ActiveDocChangeNotify()
        Public Event DocumentLoadNotify2(ByVal docTitle As String, ByVal docPath As String)
        Public Event FileNewNotify2(ByVal NewDoc As Object, ByVal DocType As Integer, ByVal TemplateName As String)
        Public Event ActiveModelDocChangeNotify()
        Public Event FileOpenPostNotify(ByVal FileName As String)

        Public ReadOnly Messages As New List(Of String)
        Public ReadOnly Documents As New List(Of ModelDoc2)
        Public ReadOnly FileTypes As New List(Of FileType)
        Public ReadOnly CommandManagers As New SortedDictionary(Of Integer, CommandManager)
        Public ReadOnly Callbacks As New Dictionary(Of Integer, Object)
        Public ActivePage As PropertyManagerPage2
        Private active As ModelDoc2

#Region "SolidWorks API"
        Public Function SetAddinCallbackInfo(ByVal ModuleHandle As Long, ByVal AddinCallbacks As Object, ByVal Cookie As Integer) As Boolean
            Callbacks(Cookie) = AddinCallbacks
            Return True
        End Function

        Public Function AddFileSaveAsItem2(ByVal Cookie As Integer, ByVal MethodName As String, ByVal Description As String, ByVal Extension As String, ByVal DocType As Integer) As Boolean
            FileTypes.Add(New FileType(Cookie, MethodName, Description, Extension, DocType))
            Return True
        End Function

        Public Function RemoveFileSaveAsItem2(ByVal Cookie As Integer, ByVal MethodName As String, ByVal Description As String, ByVal Extension As String, ByVal DocType As Integer) As Boolean
            Return FileTypes.RemoveAll(Function(t) t.Equals(New FileType(Cookie, MethodName, Description, Extension, DocType))) > 0
        End Function

        Public Function AddFileOpenItem3(ByVal Cookie As Integer, ByVal MethodName As String, ByVal Description As String, ByVal Extension As String, ByVal BitmapPath As String, ByVal ToolTip As String) As Boolean
            FileTypes.Add(New FileType(Cookie, MethodName, Description, Extension, FileType.OpenItem))
            Return True
        End Function

        Public Function RemoveFileOpenItem2(ByVal Cookie As Integer, ByVal MethodName As String, ByVal Description As String, ByVal Extension As String) As Boolean
            Return FileTypes.RemoveAll(Function(t) t.Equals(New FileType(Cookie, MethodName, Description, Extension, FileType.OpenItem))) > 0
        End Function

        Public Function GetCommandManager(ByVal Cookie As Integer) As CommandManager
            If Not CommandManagers.ContainsKey(Cookie) Then CommandManagers(Cookie) = New CommandManager
            Return CommandManagers(Cookie)
        End Function

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return active
            End Get
        End Property

        Public Function GetFirstDocument() As Object
            Return Documents.FirstOrDefault()
        End Function

        Public Sub SendMsgToUser(ByVal Message As String)
            Messages.Add(Message)
            Console.WriteLine("SolidWorks: " & Message)
        End Sub

        ''' <summary>
        ''' No box is shown and any Icon and Buttons give 1 here, whereas SolidWorks waits for the
        ''' user and returns the button that was pressed.
        ''' </summary>
        Public Function SendMsgToUser2(ByVal Message As String, ByVal Icon As Integer, ByVal Buttons As Integer) As Integer
            SendMsgToUser(Message)
            Return 1
        End Function

        ''' <summary>
        ''' Options is ignored and Errors is always 0 here; in SolidWorks, Options chooses the
        ''' page's buttons and behaviour, and Errors reports a page that could not be made.
        ''' </summary>
        Public Function CreatePropertyManagerPage(ByVal Title As String, ByVal Options As Integer, ByVal Handler As Object, ByRef Errors As Integer) As Object
            Errors = 0
            Return New PropertyManagerPage2(Me, Title, Handler)
        End Function

        ''' <summary>
        ''' Options and Configuration are ignored and Warnings is always 0 here, whereas SolidWorks
        ''' applies the open options, opens the named configuration and reports warnings.
        ''' </summary>
        Public Function OpenDoc6(ByVal FileName As String, ByVal Type As Integer, ByVal Options As Integer, ByVal Configuration As String, ByRef Errors As Integer, ByRef Warnings As Integer) As ModelDoc2
            Warnings = 0
            Dim fullName As String = Path.GetFullPath(FileName)
            Dim doc As ModelDoc2 = Documents.Find(Function(d) d.GetPathName() = fullName)
            If doc Is Nothing Then
                If Not System.IO.File.Exists(fullName) Then
                    Errors = 2
                    SendMsgToUser("File not found: " & FileName)
                    Return Nothing
                End If
                RaiseEvent DocumentLoadNotify2(Path.GetFileName(fullName), fullName)
                doc = ModelDoc2.Create(Me, Type, fullName)
                Documents.Add(doc)
                RaiseEvent FileOpenPostNotify(fullName)
            End If
            Errors = 0
            Activate(doc)
            Return doc
        End Function

        ''' <summary>A document that was never saved counts as unsaved: it stays open unless
        ''' IncludeUnsaved is given.</summary>
        Public Function CloseAllDocuments(ByVal IncludeUnsaved As Boolean) As Boolean
            For Each doc In Documents.Where(Function(d) IncludeUnsaved OrElse d.GetPathName() <> "").ToList()
                Activate(doc)
                CloseDoc()
            Next
            Return True
        End Function
#End Region

#Region "What a user does (the host's commands)"
        Public Function NewDocument(ByVal type As Integer) As ModelDoc2
            Dim doc As ModelDoc2 = ModelDoc2.Create(Me, type, "")
            Documents.Add(doc)
            RaiseEvent FileNewNotify2(doc, type, "")
            Activate(doc)
            Return doc
        End Function

        ''' <summary>Opens a file: an add-in's Open type gets the path and two characters that it
        ''' strips; other files open as documents by their extension.</summary>
        Public Sub Open(ByVal fileName As String)
            Dim ext As String = Path.GetExtension(fileName).TrimStart("."c).ToLower()
            Dim item As FileType = FileTypes.Find(Function(t) t.DocType = FileType.OpenItem AndAlso t.Extension = ext)
            If item IsNot Nothing Then
                CallAddin(item.Cookie, item.Method, fileName & "||")
            ElseIf ModelDoc2.TypeOfExtension(ext) <> swDocumentTypes_e.swDocNONE Then
                OpenDoc6(fileName, ModelDoc2.TypeOfExtension(ext), 1, "", 0, 0)
            Else
                SendMsgToUser("No file type opens ." & ext)
            End If
        End Sub

        ''' <summary>Saves the active document: an add-in's Save As type gets the path followed by
        ''' "." and the extension again; the document's own type writes the stand-in file.</summary>
        Public Sub SaveAs(ByVal fileName As String)
            If active Is Nothing Then
                SendMsgToUser("No active document")
                Return
            End If
            Dim ext As String = Path.GetExtension(fileName).TrimStart("."c).ToLower()
            Dim item As FileType = FileTypes.Find(Function(t) t.DocType = active.GetType() AndAlso t.Extension = ext)
            If item IsNot Nothing Then
                CallAddin(item.Cookie, item.Method, fileName & "." & ext)
            ElseIf ModelDoc2.TypeOfExtension(ext) = active.GetType() Then
                active.SaveTo(Path.GetFullPath(fileName))
            Else
                SendMsgToUser("No Save As type ." & ext & " for this document")
            End If
        End Sub

        Public Sub CloseDoc()
            If active Is Nothing Then Return
            Dim doc As ModelDoc2 = active
            Documents.Remove(doc)
            doc.Destroy()
            Activate(Documents.LastOrDefault())
        End Sub

        ''' <summary>The command items of every add-in, in the order that Menu numbers them.</summary>
        Public Function CommandItems() As List(Of KeyValuePair(Of Integer, CommandItem))
            Dim items As New List(Of KeyValuePair(Of Integer, CommandItem))
            For Each manager In CommandManagers
                For Each group In manager.Value.Groups
                    items.AddRange(group.Items.Select(Function(i) New KeyValuePair(Of Integer, CommandItem)(manager.Key, i)))
                Next
            Next
            Return items
        End Function

        ''' <summary>Runs the enable callback of an item: 1 enabled, 0 disabled.</summary>
        Public Function CommandEnabled(ByVal number As Integer) As Integer
            Dim item = CommandItems()(number - 1)
            Return CInt(CallAddin(item.Key, item.Value.EnableMethod))
        End Function

        ''' <summary>Runs a command item as a user's click does: a disabled one does nothing.</summary>
        Public Sub RunCommand(ByVal number As Integer)
            Dim item = CommandItems()(number - 1)
            If CommandEnabled(number) = 1 Then
                CallAddin(item.Key, item.Value.Callback)
            Else
                SendMsgToUser(item.Value.Name & " is disabled")
            End If
        End Sub

        Public Function Menu() As List(Of String)
            Dim lines As New List(Of String)
            Dim number As Integer = 0
            For Each manager In CommandManagers
                For Each group In manager.Value.Groups
                    lines.Add("group " & group.Title & If(group.Active, "", " (inactive)"))
                    For Each item In group.Items
                        number += 1
                        Dim state As String
                        Try
                            state = If(CommandEnabled(number) = 1, "enabled", "disabled")
                        Catch ex As Exception
                            state = "enable callback failed: " & ex.Message
                        End Try
                        lines.Add(String.Format("  {0} {1} [{2}]", number, item.Name, state))
                    Next
                Next
            Next
            For Each t In FileTypes
                lines.Add(String.Format("{0} {1} ({2})", If(t.DocType = FileType.OpenItem, "open", "save as " & CType(t.DocType, swDocumentTypes_e).ToString()), t.Description, t.Method))
            Next
            Return lines
        End Function

        Public Function CallAddin(ByVal cookie As Integer, ByVal method As String, ParamArray args() As Object) As Object
            Return CallByName(Callbacks(cookie), method, CallType.Method, args)
        End Function

        Private Sub Activate(ByVal doc As ModelDoc2)
            active = doc
            RaiseEvent ActiveDocChangeNotify()
            RaiseEvent ActiveModelDocChangeNotify()
        End Sub
#End Region
    End Class

    ''' <summary>A Save As item (with its document type) or an Open item.</summary>
    Public Class FileType
        Public Const OpenItem As Integer = -1
        Public ReadOnly Cookie As Integer
        Public ReadOnly Method As String
        Public ReadOnly Description As String
        Public ReadOnly Extension As String
        Public ReadOnly DocType As Integer

        Public Sub New(ByVal cookie As Integer, ByVal method As String, ByVal description As String, ByVal extension As String, ByVal docType As Integer)
            Me.Cookie = cookie
            Me.Method = method
            Me.Description = description
            Me.Extension = extension.ToLower()
            Me.DocType = docType
        End Sub

        Public Overrides Function Equals(ByVal other As Object) As Boolean
            Dim t = TryCast(other, FileType)
            Return t IsNot Nothing AndAlso t.Cookie = Cookie AndAlso t.Method = Method AndAlso t.Extension = Extension AndAlso t.DocType = DocType
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Method.GetHashCode()
        End Function
    End Class

    Public Class ModelDoc2
        Public Event DestroyNotify2(ByVal DestroyType As Integer)
        Protected ReadOnly app As SldWorks
        Private ReadOnly type As Integer
        Protected pathName As String

        Protected Sub New(ByVal app As SldWorks, ByVal type As Integer, ByVal pathName As String)
            Me.app = app
            Me.type = type
            Me.pathName = pathName
        End Sub

        Friend Shared Function Create(ByVal app As SldWorks, ByVal type As Integer, ByVal pathName As String) As ModelDoc2
            If type = swDocumentTypes_e.swDocASSEMBLY Then Return New AssemblyDoc(app, pathName)
            Return New ModelDoc2(app, type, pathName)
        End Function

        Friend Shared Function TypeOfExtension(ByVal ext As String) As swDocumentTypes_e
            Select Case ext
                Case "sldprt" : Return swDocumentTypes_e.swDocPART
                Case "sldasm" : Return swDocumentTypes_e.swDocASSEMBLY
                Case "slddrw" : Return swDocumentTypes_e.swDocDRAWING
            End Select
            Return swDocumentTypes_e.swDocNONE
        End Function

        Public Function GetPathName() As String
            Return pathName
        End Function

        ''' <summary>The document type (swDocumentTypes_e).</summary>
        Public Shadows Function [GetType]() As Integer
            Return type
        End Function

        Public Function GetNext() As Object
            Dim index As Integer = app.Documents.IndexOf(Me)
            Return If(index + 1 < app.Documents.Count, app.Documents(index + 1), Nothing)
        End Function

        Public ReadOnly Property Extension As ModelDocExtension
            Get
                Return New ModelDocExtension
            End Get
        End Property

        Friend Overridable Sub SaveTo(ByVal fileName As String)
            System.IO.File.WriteAllText(fileName, CType(type, swDocumentTypes_e).ToString() & vbLf)
            pathName = fileName
        End Sub

        Friend Sub Destroy()
            RaiseEvent DestroyNotify2(0)
        End Sub
    End Class

    Public Class AssemblyDoc
        Inherits ModelDoc2
        Private ReadOnly components As New List(Of Component2)

        Friend Sub New(ByVal app As SldWorks, ByVal pathName As String)
            MyBase.New(app, swDocumentTypes_e.swDocASSEMBLY, pathName)
            If pathName <> "" Then components = Component2.Read(pathName)
        End Sub

        ''' <summary>The add-ins ask for the top-level components only.</summary>
        Public Function GetComponentCount(ByVal TopLevelOnly As Boolean) As Integer
            Return components.Count
        End Function

        ''' <summary>
        ''' TopLevelOnly is ignored here as well, so nested components are reached only through
        ''' GetChildren; SolidWorks returns them all when it is False.
        ''' </summary>
        Public Function GetComponents(ByVal TopLevelOnly As Boolean) As Object
            Return components.ToArray()
        End Function

        Friend Overrides Sub SaveTo(ByVal fileName As String)
            System.IO.File.WriteAllLines(fileName, components.Select(Function(c) c.GetPathName()))
            pathName = fileName
        End Sub
    End Class

    Public Class Component2
        Private ReadOnly pathName As String

        Friend Sub New(ByVal pathName As String)
            Me.pathName = pathName
        End Sub

        ''' <summary>The components that an assembly file lists, one path a line.</summary>
        Friend Shared Function Read(ByVal assemblyPath As String) As List(Of Component2)
            Dim folder As String = Path.GetDirectoryName(assemblyPath)
            Return System.IO.File.ReadAllLines(assemblyPath).Where(Function(l) l.Trim() <> "").Select(Function(l) New Component2(Path.GetFullPath(Path.Combine(folder, l.Trim())))).ToList()
        End Function

        Public Function GetPathName() As String
            Return pathName
        End Function

        ''' <summary>A sub-assembly's components; empty for a part.</summary>
        Public Function GetChildren() As Object
            If pathName.ToLower().EndsWith(".sldasm") AndAlso System.IO.File.Exists(pathName) Then Return Read(pathName).ToArray()
            Return New Component2() {}
        End Function
    End Class

    Public Class ModelDocExtension
        Public Function GetMotionStudyManager() As Object
            Return New MotionStudyManager
        End Function
    End Class
End Namespace
