' ZWCAD stand-in: the application, its documents and the editor's prompts, which read typed lines
' from standard input and write to standard output. Written from CallaLix's own calls.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.ApplicationServices

    Public NotInheritable Class Application
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
        ''' <summary>
        ''' A fixed version number in this stub, unlike ZWCAD, where it reports the version of the
        ''' running host.
        ''' </summary>
        Public Shared ReadOnly Property Version As New Version(25, 0)
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(sender As Object, e As DocumentCollectionEventArgs)

    Public Class DocumentCollection
        ''' <summary>Words typed by SendStringToExecute, run by the host once the running command returns.</summary>
        Friend ReadOnly Pending As New Text.StringBuilder()
        Public Property MdiActiveDocument As Document
        Public Event DocumentActivated As DocumentCollectionEventHandler
        ''' <summary>
        ''' This stub never raises this event, while ZWCAD raises it before a document closes.
        ''' </summary>
        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        ''' <summary>Opens a drawing (or a new one when <paramref name="fileName"/> is empty) as the active document.</summary>
        Friend Function Open(fileName As String) As Document
            Dim db As New Database(True, False)
            Dim name = "Drawing1.dwg"
            If Not String.IsNullOrEmpty(fileName) Then
                name = IO.Path.GetFullPath(fileName)
                db.ReadDwgFile(name, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                db.Filename = name
            End If
            MdiActiveDocument = New Document(db, name)
            RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(MdiActiveDocument))
            Return MdiActiveDocument
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        ''' <summary>
        ''' The body is empty, so the lock guards nothing in this stub, unlike ZWCAD, where the
        ''' document stays locked until the lock is disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Private ReadOnly _name As String
        Friend Sub New(db As Database, name As String)
            Database = db
            _name = name
            Editor = New Editor(Me)
        End Sub
        ''' <summary>The drawing's full path; a new unsaved drawing has a default name without a folder.</summary>
        Public ReadOnly Property Name As String
            Get
                Return If(String.IsNullOrEmpty(Database.Filename), _name, Database.Filename)
            End Get
        End Property
        ''' <summary>Whether the drawing was opened from or saved to a file.</summary>
        Public ReadOnly Property IsNamedDrawing As Boolean
            Get
                Return Not String.IsNullOrEmpty(Database.Filename)
            End Get
        End Property
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
        ''' <summary>
        ''' The three flags are ignored, and the text goes to one buffer that every document shares,
        ''' unlike ZWCAD, which queues the command on this document's command line.
        ''' </summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Application.DocumentManager.Pending.Append(command)
        End Sub
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
        Keyword = -5005
    End Enum

    Public Class PromptOptions
        Public Property Message As String
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Property UseDashedLine As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Property AllowSpaces As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Keyword
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class KeywordCollection
        Inherits List(Of Keyword)
        Public Property [Default] As String
        Public Overloads Sub Add(globalName As String)
            Add(New Keyword(globalName))
        End Sub
        ''' <summary>
        ''' The local and display names are dropped in this stub, unlike ZWCAD, which keeps them on
        ''' the keyword.
        ''' </summary>
        Public Overloads Sub Add(globalName As String, localName As String, displayName As String)
            Add(New Keyword(globalName))
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public ReadOnly Property Keywords As New KeywordCollection()
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, text As String)
            Me.Status = status
            StringResult = text
        End Sub
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(status As PromptStatus, id As ObjectId)
            MyBase.New(status, Nothing)
            ObjectId = id
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, value As Point3d)
            MyBase.New(status, Nothing)
            Me.Value = value
        End Sub
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable(Of SelectedObject)
        Private ReadOnly _ids As List(Of ObjectId)
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            _ids = ids.ToList()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _ids.Count
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return _ids.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator(Of SelectedObject) Implements IEnumerable(Of SelectedObject).GetEnumerator
            Return _ids.Select(Function(i) New SelectedObject(i)).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            MyBase.New(status, Nothing)
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
        ''' <summary>An entity passes when each value matches its DXF name (code 0) or layer (code 8), with * and ? wildcards.</summary>
        Friend Function Passes(ent As Entity) As Boolean
            For Each tv In Values
                Dim subject As String
                Select Case tv.TypeCode
                    Case DxfCode.Start : subject = ent.DxfName
                    Case DxfCode.LayerName : subject = ent.Layer
                    ' Any code other than 0 or 8 is skipped and counts as a pass, unlike ZWCAD,
                    ' which applies each code of the filter.
                    Case Else : Continue For
                End Select
                If Not subject.ToUpperInvariant() Like CStr(tv.Value).ToUpperInvariant() Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class SelectionAddedEventArgs
        Inherits EventArgs
        Public ReadOnly Property AddedObjects As SelectionSet
        Friend Sub New(added As SelectionSet)
            AddedObjects = added
        End Sub
    End Class
    Public Class SelectionRemovedEventArgs
        Inherits EventArgs
        Public ReadOnly Property RemovedObjects As SelectionSet
    End Class
    Public Class PointMonitorEventArgs
        Inherits EventArgs
    End Class
    Public Delegate Sub SelectionAddedEventHandler(sender As Object, e As SelectionAddedEventArgs)
    Public Delegate Sub SelectionRemovedEventHandler(sender As Object, e As SelectionRemovedEventArgs)
    Public Delegate Sub PointMonitorEventHandler(sender As Object, e As PointMonitorEventArgs)

    ''' <summary>The command line: each prompt prints its message and reads one line; an empty line cancels.</summary>
    Public Class Editor
        Private ReadOnly _doc As ApplicationServices.Document
        Public Event SelectionAdded As SelectionAddedEventHandler
        ''' <summary>
        ''' RemovedObjects is never set, and this stub never raises SelectionRemoved or
        ''' PointMonitor, unlike ZWCAD.
        ''' </summary>
        Public Event SelectionRemoved As SelectionRemovedEventHandler
        Public Event PointMonitor As PointMonitorEventHandler
        ' The objects the last selection picked: what SelectImplied gives.
        Private _picked As SelectionSet
        Friend Sub New(doc As ApplicationServices.Document)
            _doc = doc
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Out.Write(If(parameter Is Nothing OrElse parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub

        ''' <summary>Prints the message and reads a line; Nothing when it is empty or input has ended.</summary>
        Private Function Ask(message As String) As String
            Console.Out.Write(message & " ")
            Dim line = Console.In.ReadLine()
            Console.Out.WriteLine()
            If line Is Nothing OrElse line.Trim() = "" Then Return Nothing
            Return line.Trim()
        End Function

        Private Function Entities(spaceOnly As Boolean) As IEnumerable(Of Entity)
            Dim db = _doc.Database
            If spaceOnly Then Return db.ModelSpace.Entities.Where(Function(e) Not e.Erased)
            Return db.BlockTableObj.Records.OfType(Of BlockTableRecord)().Where(Function(b) b.IsLayout).SelectMany(Function(b) b.Entities).Where(Function(e) Not e.Erased)
        End Function

        Private Function Lookup(text As String) As Entity
            Dim h As Long
            If Not Long.TryParse(text, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, h) Then Return Nothing
            Dim obj As DBObject = Nothing
            If Not _doc.Database.Objects.TryGetValue(h, obj) OrElse obj.Erased Then Return Nothing
            Return TryCast(obj, Entity)
        End Function

        ''' <summary>
        ''' Reads a typed hexadecimal handle instead of a pick. A handle that is unknown, erased or
        ''' not an entity gives Error.
        ''' </summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Dim text = Ask(options.Message)
            If text Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
            Dim ent = Lookup(text)
            If ent Is Nothing Then
                WriteMessage(vbLf & "No entity with handle " & text & vbLf)
                Return New PromptEntityResult(PromptStatus.Error, ObjectId.Null)
            End If
            Return New PromptEntityResult(PromptStatus.OK, ent.ObjectId)
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function
        ''' <summary>
        ''' Reads x,y or x,y,z as invariant-culture numbers, and a missing z gives 0. UseDashedLine
        ''' is ignored, unlike ZWCAD, which shows tracking while a point is picked.
        ''' </summary>
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim text = Ask(options.Message)
            If text Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, New Point3d())
            Dim parts = text.Split(","c)
            Dim v(2) As Double
            If parts.Length < 2 OrElse parts.Length > 3 Then Return New PromptPointResult(PromptStatus.Error, New Point3d())
            For i = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v(i)) Then Return New PromptPointResult(PromptStatus.Error, New Point3d())
            Next
            Return New PromptPointResult(PromptStatus.OK, New Point3d(v(0), v(1), v(2)))
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New SelectionFilter(New TypedValue() {}))
        End Function
        ''' <summary>Reads handles separated by spaces, or ALL for every entity of the current space; the picked objects raise SelectionAdded.</summary>
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Dim text = Ask(vbLf & "Select objects (handles or ALL):")
            If text Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim picked As IEnumerable(Of Entity)
            If text.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
                picked = Entities(True)
            Else
                picked = text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Lookup).Where(Function(e) e IsNot Nothing)
            End If
            Dim res = Result(picked.Where(AddressOf filter.Passes))
            If res.Status = PromptStatus.OK Then
                ' _picked keeps the last successful GetSelection for SelectImplied and is never
                ' cleared, unlike ZWCAD, whose implied selection is the set picked before the
                ' command started.
                _picked = res.Value
                RaiseEvent SelectionAdded(Me, New SelectionAddedEventArgs(res.Value))
            End If
            Return res
        End Function
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Result(Entities(False).Where(AddressOf filter.Passes))
        End Function
        Private Shared Function Result(picked As IEnumerable(Of Entity)) As PromptSelectionResult
            Dim ids = picked.Select(Function(e) e.ObjectId).Distinct().ToList()
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Function SelectImplied() As PromptSelectionResult
            If _picked Is Nothing Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, _picked)
        End Function

        ' Named only by code that no job reaches: plain declarations.
        Public Function SelectCrossingPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            ' This member and the ones below throw in this stub, unlike ZWCAD, where they select
            ' by polygon, prompt for keywords or text, or regenerate the drawing.
            Throw New NotImplementedException()
        End Function
        Public Function SelectWindowPolygon(polygon As Point3dCollection, filter As SelectionFilter) As PromptSelectionResult
            Throw New NotImplementedException()
        End Function
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Throw New NotImplementedException()
        End Function
        Public Function GetString(options As PromptStringOptions) As PromptResult
            Throw New NotImplementedException()
        End Function
        Public Sub Regen()
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
