' Stand-in for Windows Media Center's object store (Microsoft.MediaCenter.Store): the one store is
' kept in one XML file named by the MEDIACENTER_STORE environment variable, seeded from the scanned
' lineup in ScannedLineup.xml when the file does not exist. Each stored object is a view over one
' element of that file; Update writes the file, and the file is read again when someone else
' (loadmxf, a tester) has changed it.
Namespace Microsoft.MediaCenter.Store

    Public Delegate Sub UpdateDelegate()

    Public Class ObjectStore
        Public Const PathVariable As String = "MEDIACENTER_STORE"
        Private Shared ReadOnly _default As New ObjectStore()
        Private _doc As XDocument
        Private _index As Dictionary(Of String, XElement)
        Private _path As String
        Private _stamp As Date
        Private _length As Long

        Public Shared Function Open(ByVal clientName As String, ByVal password As String) As ObjectStore
            Return DefaultSingleton
        End Function

        Public Shared ReadOnly Property DefaultSingleton As ObjectStore
            Get
                _default.Sync()
                Return _default
            End Get
        End Property

        ' The one store stays open for the life of the process.
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return False
            End Get
        End Property

        Friend Sub Sync()
            SyncLock Me
                Dim p As String = Environment.GetEnvironmentVariable(PathVariable)
                If String.IsNullOrEmpty(p) Then Throw New InvalidOperationException(PathVariable & " does not name the store file")
                If Not File.Exists(p) Then
                    Using seed As Stream = GetType(ObjectStore).Assembly.GetManifestResourceStream("ScannedLineup.xml")
                        XDocument.Load(seed).Save(p)
                    End Using
                End If
                Dim info As New FileInfo(p)
                If p = _path AndAlso info.LastWriteTimeUtc = _stamp AndAlso info.Length = _length Then Return
                _doc = XDocument.Load(p)
                _index = _doc.Root.Descendants().Where(Function(x) x.@id IsNot Nothing).ToDictionary(Function(x) x.@id)
                _path = p
                _stamp = info.LastWriteTimeUtc
                _length = info.Length
            End SyncLock
        End Sub

        Friend Sub Save()
            SyncLock Me
                ' written aside and renamed over the file, so readers never see half of it
                _doc.Save(_path & ".new")
                File.Replace(_path & ".new", _path, Nothing)
                Dim info As New FileInfo(_path)
                _stamp = info.LastWriteTimeUtc
                _length = info.Length
            End SyncLock
        End Sub

        Friend ReadOnly Property Root As XElement
            Get
                Return _doc.Root
            End Get
        End Property

        Friend Function Find(ByVal id As String) As XElement
            Dim e As XElement = Nothing
            If id IsNot Nothing Then _index.TryGetValue(id, e)
            Return e
        End Function

        Friend Function All(ByVal name As String) As List(Of XElement)
            SyncLock Me
                Return _doc.Root.Elements(name).ToList()
            End SyncLock
        End Function

        ' A new element with the next free id; it joins the file when Add is called for it.
        Friend Function Create(ByVal name As String) As XElement
            SyncLock Me
                Dim id As Long = CLng(_doc.Root.@nextId)
                _doc.Root.@nextId = CStr(id + 1)
                Return New XElement(name, New XAttribute("id", id))
            End SyncLock
        End Function

        Friend Sub Add(ByVal e As XElement)
            SyncLock Me
                _doc.Root.Add(e)
                For Each x As XElement In e.DescendantsAndSelf()
                    If x.@id IsNot Nothing Then _index(x.@id) = x
                Next
            End SyncLock
        End Sub

        Friend Function Wrap(ByVal e As XElement) As StoredObject
            If e Is Nothing Then Return Nothing
            Select Case e.Name.LocalName
                Case "Service" : Return New Guide.Service(Me, e)
                Case "Program" : Return New Guide.Program(Me, e)
                Case "ScheduleEntry" : Return New Guide.ScheduleEntry(Me, e)
                Case "Channel" : Return If(e.@merged = "true", New Guide.MergedChannel(Me, e), New Guide.Channel(Me, e))
                Case "Lineup" : Return If(e.@merged = "true", New Guide.MergedLineup(Me, e), New Guide.Lineup(Me, e))
            End Select
            Return Nothing
        End Function

        Friend Function AllOf(Of T As StoredObject)(ByVal name As String) As IEnumerable(Of T)
            Return All(name).Select(Function(x) DirectCast(Wrap(x), T))
        End Function

        Friend Sub Remove(ByVal e As XElement)
            SyncLock Me
                _index.Remove(e.@id)
                e.Remove()
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' A view over one element of the store file, compared by id.
    ''' </summary>
    Public MustInherit Class StoredObject
        Friend E As XElement
        Friend ReadOnly Store As ObjectStore

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            Me.Store = store
            Me.E = e
        End Sub

        Public ReadOnly Property Id As Long
            Get
                Return CLng(E.@id)
            End Get
        End Property

        Public ReadOnly Property ObjectStore As ObjectStore
            Get
                Return Store
            End Get
        End Property

        Public Function GetUIdValue(Optional ByVal create As Boolean = False) As String
            If create AndAlso E.@uid Is Nothing Then E.@uid = String.Format("!{0}!{1}", E.Name.LocalName, E.@id)
            Return E.@uid
        End Function

        Public Sub Update()
            Store.Save()
        End Sub

        Public Sub Update(ByVal change As UpdateDelegate)
            change()
            Store.Save()
        End Sub

        ' Reads the file again if it changed and takes this object's element from it.
        Public Sub Refresh(Optional ByVal fromStore As Boolean = True)
            Store.Sync()
            Dim fresh As XElement = Store.Find(E.@id)
            If fresh IsNot Nothing Then E = fresh
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As StoredObject = TryCast(obj, StoredObject)
            Return other IsNot Nothing AndAlso other.E.@id = E.@id
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return E.@id.GetHashCode()
        End Function

        Friend Function Text(ByVal name As String) As String
            Return CStr(E.Attribute(name))
        End Function

        Friend Function Int(ByVal name As String, Optional ByVal fallback As Integer = 0) As Integer
            Return If(E.Attribute(name) Is Nothing, fallback, CInt(E.Attribute(name)))
        End Function

        Friend Function Flag(ByVal name As String) As Boolean
            Return CStr(E.Attribute(name)) = "true"
        End Function

        Friend Function Time(ByVal name As String) As Date
            Return Date.Parse(CStr(E.Attribute(name)), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)
        End Function

        Friend Function Choice(Of T As Structure)(ByVal name As String, ByVal fallback As T) As T
            Return If(E.Attribute(name) Is Nothing, fallback, CType([Enum].Parse(GetType(T), CStr(E.Attribute(name))), T))
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal value As Object)
            If TypeOf value Is Date Then value = CDate(value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ")
            If TypeOf value Is Boolean Then value = If(CBool(value), "true", "false")
            E.SetAttributeValue(name, value)
        End Sub

        ' The object whose id this object's attribute holds.
        Friend Function Related(Of T As StoredObject)(ByVal name As String) As T
            Return TryCast(Store.Wrap(Store.Find(Text(name))), T)
        End Function
    End Class

    Public Class Util
        Public Shared ReadOnly Property DefaultObjectStore As ObjectStore
            Get
                Return ObjectStore.DefaultSingleton
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Whether Media Center's TV set-up has been run: the store file's tvConfigured attribute.
    ''' </summary>
    Public Class Settings
        Public Shared ReadOnly Property TVConfiguration As Settings
            Get
                ObjectStore.DefaultSingleton.Sync()
                Return New Settings()
            End Get
        End Property

        Public Shared ReadOnly Property IsTVConfigured As Boolean
            Get
                Return ObjectStore.DefaultSingleton.Root.@tvConfigured = "true"
            End Get
        End Property
    End Class

End Namespace
