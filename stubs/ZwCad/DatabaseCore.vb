' ZWCAD stand-in: the drawing's object model held in memory (ids, handles, objects, transactions,
' dictionaries, records). Written from CallaLix's own calls; not the maker's API.
Imports ZwSoft.ZwCAD.Runtime

Namespace ZwSoft.ZwCAD.Runtime
    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Friend Sub New(name As String, dxfName As String)
            Me.Name = name
            Me.DxfName = dxfName
        End Sub
    End Class

    Public Class RXObject
        Public Shared Function GetClass(t As Type) As RXClass
            ' Builds a new RXClass from the .NET type name on each call, unlike ZWCAD, which
            ' returns the one registered class with its own names. Two results are therefore never
            ' the same object.
            Return New RXClass(t.Name, t.Name.ToUpperInvariant())
        End Function
    End Class
End Namespace

Namespace ZwSoft.ZwCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
        USSurveyFeet = 21
    End Enum

    Public Enum DwgVersion
        AC1015 = 23
        AC1018 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Current = 33
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    Public Enum DxfCode
        Start = 0
        Text = 1
        LayerName = 8
    End Enum

    Public Class SecurityParameters
    End Class

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>The id of an object of a drawing: here the object itself.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Database IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Obj?.Database
            End Get
        End Property
        Public Function GetObject(mode As OpenMode) As DBObject
            Return DBObject.Open(Me, mode, False)
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso DirectCast(o, ObjectId).Obj Is Obj
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj))
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & TypeCode & "," & Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue), IDisposable
        Private ReadOnly _values As New List(Of TypedValue)
        Public Sub New()
        End Sub
        Public Sub New(ParamArray values As TypedValue())
            If values IsNot Nothing Then _values.AddRange(values)
        End Sub
        Public Sub Add(value As TypedValue)
            _values.Add(value)
        End Sub
        Public Function AsArray() As TypedValue()
            Return _values.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return _values.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class IdPair
        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        ''' <summary>
        ''' isCloned, isPrimary and isOwnerXlated are dropped, unlike ZWCAD, where a pair keeps
        ''' these flags.
        ''' </summary>
        Public Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean, isPrimary As Boolean, isOwnerXlated As Boolean)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    Public Class IdMapping
        Implements IDisposable
        Friend ReadOnly Pairs As New Dictionary(Of ObjectId, ObjectId)
        Public Sub Add(pair As IdPair)
            Pairs(pair.Key) = pair.Value
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Any object of a drawing.</summary>
    Public Class DBObject
        Implements IDisposable
        Friend Db As Database
        Friend HandleValue As Long
        Friend Owner As DBObject
        Friend Erased As Boolean
        Friend WriteEnabled As Boolean = True
        Friend XDataBuffer As ResultBuffer
        Friend ExtDict As DBDictionary
        Friend Reactors As New List(Of DBObject)
        ''' <summary>The DXF name under which the object is written.</summary>
        Friend Overridable ReadOnly Property DxfName As String
            Get
                Return Me.GetType().Name.ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return If(Owner Is Nothing, ObjectId.Null, Owner.ObjectId)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return WriteEnabled
            End Get
        End Property
        Public Property XData As ResultBuffer
            Get
                If XDataBuffer Is Nothing Then Return Nothing
                Return New ResultBuffer(XDataBuffer.AsArray())
            End Get
            Set(value As ResultBuffer)
                ' Replaces the whole buffer and checks no application name, unlike ZWCAD, which
                ' replaces only the applications the buffer names and rejects an unregistered one.
                AssertWrite()
                XDataBuffer = If(value Is Nothing, Nothing, New ResultBuffer(value.AsArray()))
            End Set
        End Property
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return If(ExtDict Is Nothing, ObjectId.Null, ExtDict.ObjectId)
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            AssertWrite()
            If ExtDict IsNot Nothing Then Return
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "object not in a database")
            ExtDict = New DBDictionary()
            Db.AddObject(ExtDict, Me)
            ExtDict.Reactors.Add(Me)
        End Sub
        Public Function GetPersistentReactorIds() As ObjectIdCollection
            Dim ids As New ObjectIdCollection()
            For Each r In Reactors
                ids.Add(r.ObjectId)
            Next
            Return ids
        End Function
        Public Sub [Erase]()
            AssertWrite()
            Erased = True
        End Sub
        Public Sub UpgradeOpen()
            WriteEnabled = True
            Db?.TransactionManager.TopTransaction?.Track(Me)
        End Sub
        ''' <summary>No host COM object stands behind an object here.</summary>
        Public ReadOnly Property ZcadObject As Object
            Get
                Throw New NotSupportedException("no COM object in the stand-in")
            End Get
        End Property
        Public Function GetRXClass() As RXClass
            Return New RXClass(Me.GetType().Name, DxfName)
        End Function

        ''' <summary>Copies the object into the database of <paramref name="owner"/> with a new handle.</summary>
        Public Function WblockClone(owner As DBObject, mapping As IdMapping, isPrimary As Boolean) As DBObject
            ' Copies only this object and ignores isPrimary. The copy is not added to the owner's
            ' container, unlike ZWCAD, which also clones what the object owns.
            Dim copy = WblockCloneRaw()
            owner.Db.AddObject(copy, owner)
            If mapping IsNot Nothing Then mapping.Pairs(ObjectId) = copy.ObjectId
            Return copy
        End Function
        ''' <summary>A copy of the object outside any database, without extension dictionary or reactors.</summary>
        Friend Function WblockCloneRaw() As DBObject
            Dim copy = DirectCast(Me.MemberwiseClone(), DBObject)
            copy.Db = Nothing
            copy.HandleValue = 0
            copy.Owner = Nothing
            copy.ExtDict = Nothing
            copy.WriteEnabled = True
            copy.CloneReset()
            Return copy
        End Function
        ''' <summary>Gives a memberwise copy its own collections.</summary>
        Friend Overridable Sub CloneReset()
            Reactors = New List(Of DBObject)
        End Sub

        Friend Sub AssertWrite()
            If Not WriteEnabled Then Throw New Runtime.Exception(ErrorStatus.NotOpenForWrite, Me.GetType().Name & " " & Handle.ToString())
        End Sub

        Friend Shared Function Open(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            If id.Obj.Erased AndAlso Not openErased Then Throw New Runtime.Exception(ErrorStatus.WasErased, id.Handle.ToString())
            ' Opening ForRead does not take write access away, so an object that is still
            ' write-enabled can be changed after a read open, unlike ZWCAD, where an object opened
            ' for read refuses changes.
            If mode = OpenMode.ForWrite Then id.Obj.UpgradeOpen()
            Return id.Obj
        End Function

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly _manager As TransactionManager
        Private ReadOnly _opened As New List(Of DBObject)
        Private _ended As Boolean
        Friend Sub New(manager As TransactionManager)
            _manager = manager
        End Sub
        Friend Sub Track(obj As DBObject)
            _opened.Add(obj)
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            If _ended Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "transaction ended")
            Dim obj = DBObject.Open(id, mode, openErased)
            If mode = OpenMode.ForWrite Then _opened.Add(obj)
            Return obj
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then _opened.Add(obj)
        End Sub
        Public Sub Commit()
            [End]()
        End Sub
        ''' <summary>
        ''' Abort ends the transaction just as Commit does and undoes nothing, unlike ZWCAD, which
        ''' rolls back the changes.
        ''' </summary>
        Public Sub Abort()
            [End]()
        End Sub
        Private Sub [End]()
            If _ended Then Return
            _ended = True
            _manager.Pop(Me)
            For Each o In _opened
                If o.Db IsNot Nothing Then o.WriteEnabled = False
            Next
        End Sub
        ''' <summary>
        ''' Disposing keeps the changes as Commit does, unlike ZWCAD, where disposing an uncommitted
        ''' transaction aborts it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            [End]()
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly _stack As New List(Of Transaction)
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            _stack.Add(tr)
            Return tr
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(_stack.Count = 0, Nothing, _stack(_stack.Count - 1))
            End Get
        End Property
        Friend Sub Pop(tr As Transaction)
            _stack.Remove(tr)
        End Sub
    End Class

    Public Class DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Friend Entries As New List(Of KeyValuePair(Of String, DBObject))
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "DICTIONARY"
            End Get
        End Property
        Friend Overrides Sub CloneReset()
            MyBase.CloneReset()
            Entries = New List(Of KeyValuePair(Of String, DBObject))
        End Sub
        Private Function Find(key As String) As Integer
            Return Entries.FindIndex(Function(e) Not e.Value.Erased AndAlso String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Where(Function(e) Not e.Value.Erased).Count()
            End Get
        End Property
        Public Function Contains(key As String) As Boolean
            Return Find(key) >= 0
        End Function
        Public Function GetAt(key As String) As ObjectId
            Dim i = Find(key)
            If i < 0 Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, key)
            Return Entries(i).Value.ObjectId
        End Function
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            AssertWrite()
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotApplicable, "dictionary not in a database")
            If value.Db Is Nothing Then Db.AddObject(value, Me) Else value.Owner = Me
            Dim i = Find(key)
            If i >= 0 Then Entries(i) = New KeyValuePair(Of String, DBObject)(key, value) Else Entries.Add(New KeyValuePair(Of String, DBObject)(key, value))
            Return value.ObjectId
        End Function
        Public Sub Remove(key As String)
            AssertWrite()
            Dim i = Find(key)
            If i < 0 Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound, key)
            Entries.RemoveAt(i)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return Entries.Where(Function(e) Not e.Value.Erased).Select(Function(e) New DBDictionaryEntry(e.Key, e.Value.ObjectId)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject
        Private _data As ResultBuffer
        Public Property XlateReferences As Boolean
        Public Property Data As ResultBuffer
            Get
                Return If(_data Is Nothing, Nothing, New ResultBuffer(_data.AsArray()))
            End Get
            Set(value As ResultBuffer)
                AssertWrite()
                _data = If(value Is Nothing, Nothing, New ResultBuffer(value.AsArray()))
            End Set
        End Property
    End Class

    ''' <summary>An object of a kind the stand-in does not model, kept as its DXF group codes.</summary>
    Public Class ProxyObject
        Inherits DBObject
        Friend OriginalDxf As String
        Friend ClassName As String
        Friend AppName As String
        Friend ReadOnly Codes As New List(Of TypedValue)
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return OriginalDxf
            End Get
        End Property
        Public ReadOnly Property OriginalClassName As String
            Get
                Return ClassName
            End Get
        End Property
        Public ReadOnly Property OriginalDxfName As String
            Get
                Return OriginalDxf
            End Get
        End Property
        Public ReadOnly Property ApplicationDescription As String
            Get
                Return AppName
            End Get
        End Property
        Public ReadOnly Property ProxyFlags As Integer
            Get
                ' A fixed 0 in this stub, unlike ZWCAD, which reports the proxy's flags.
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>The drawing's geolocation object (ZCAD_GEOLOCATION, ACAD_GEOGRAPHICDATA).</summary>
    Public Class GeoLocationData
        Inherits DBObject
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "GEODATA"
            End Get
        End Property
        Private _cs As String
        Private _hScale As Double = 1
        Private _hUnits As UnitsValue
        Private _vScale As Double = 1
        Private _vUnits As UnitsValue
        Private _rss As String
        Public Property CoordinateSystem As String
            Get
                Return _cs
            End Get
            Set(value As String)
                AssertWrite()
                _cs = value
            End Set
        End Property
        Public Property HorizentalUnitsScale As Double
            Get
                Return _hScale
            End Get
            Set(value As Double)
                AssertWrite()
                _hScale = value
            End Set
        End Property
        Public Property HorizontalUnits As UnitsValue
            Get
                Return _hUnits
            End Get
            Set(value As UnitsValue)
                AssertWrite()
                _hUnits = value
            End Set
        End Property
        Public Property VerticalUnitsScale As Double
            Get
                Return _vScale
            End Get
            Set(value As Double)
                AssertWrite()
                _vScale = value
            End Set
        End Property
        Public Property VerticalUnits As UnitsValue
            Get
                Return _vUnits
            End Get
            Set(value As UnitsValue)
                AssertWrite()
                _vUnits = value
            End Set
        End Property
        Public Property GeoRSSTag As String
            Get
                Return _rss
            End Get
            Set(value As String)
                AssertWrite()
                _rss = value
            End Set
        End Property
    End Class

End Namespace
