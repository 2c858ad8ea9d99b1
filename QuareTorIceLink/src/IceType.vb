' Defines the binary encoding used on the wire and in files. IceType is the base class; each
' record type fills in its overridable Size, Read, Write and Dump, and the class supplies shared
' helpers that write integers big-endian byte by byte, strings as a 4-byte length plus one byte
' per character, and time fields as BCD. IceTime (three BCD bytes) and IceDate (a two-byte
' Modified Julian Day) combine into IceDateTime, which reads and writes the date and then the
' time. IceTypeCollection holds records in a list under a per-instance lock and loads or saves a
' whole file as records laid end to end. Because nothing separates the records, each record's Read
' and Write must handle exactly its own bytes. JobStatus pairs a message string with a FilerJob
' record.
Imports System.Runtime.CompilerServices

''' <summary>
''' Time of day as hours, minutes and seconds, one byte each in memory and one BCD byte each on the
''' wire.
''' </summary>
Public Class IceTime
    Inherits IceType

    '---- constructors ----
    Public Sub New()
        ' Takes the local clock, whereas IceDateTime's default constructor starts from UTC.
        Dim t As Date = DateAndTime.Now
        _hours = t.Hour
        _minutes = t.Minute
        _seconds = t.Second
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        Read(inStream)
    End Sub

    Public Sub New(ByVal iceTime As IceTime)
        copy(iceTime)
    End Sub

    Public Sub copy(ByVal tm As IceTime)
        ' A Nothing source resets the time to 00:00:00 rather than leaving the old value.
        If (Not tm Is Nothing) Then
            _hours = tm._hours
            _minutes = tm._minutes
            _seconds = tm._seconds
        Else
            _hours = 0
            _minutes = 0
            _seconds = 0
        End If
    End Sub

    '---- IO functions ----
    Public Overrides Function Size() As Long
        ' Len of a Byte is 1, so this is always 3, matching the three bytes that Read and Write
        ' handle.
        Return Len(_hours) + Len(_minutes) + Len(_seconds)
    End Function

    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        ' The order on the wire is hours, minutes, seconds, each a BCD byte; for example, 0x23
        ' reads as 23.
        _hours = IceType.FromBcd(IceType.GetU8(inStream))
        _minutes = IceType.FromBcd(IceType.GetU8(inStream))
        _seconds = IceType.FromBcd(IceType.GetU8(inStream))
    End Sub

    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        ' ToBcd holds only two decimal digits, so each field should stay within 0 to 99 to survive
        ' a round trip.
        IceType.PutU8(outStream, IceType.ToBcd(_hours))
        IceType.PutU8(outStream, IceType.ToBcd(_minutes))
        IceType.PutU8(outStream, IceType.ToBcd(_seconds))
    End Sub

    'accessor for hour
    Public Property Hour As Integer
        Get
            Return _hours
        End Get

        Set(ByVal value As Integer)
            ' Values above 24 are stored as 24, while minutes and seconds cap at 59.
            _hours = Math.Min(value, 24)
        End Set
    End Property

    'accessor for minute
    Public Property Minute As Integer
        Get
            Return _minutes
        End Get

        Set(ByVal value As Integer)
            _minutes = Math.Min(value, 59)
        End Set
    End Property

    'accessor for seconds
    Public Property [Second] As Integer
        Get
            Return _seconds
        End Get

        Set(ByVal value As Integer)
            _seconds = Math.Min(value, 59)
        End Set
    End Property

    Public ReadOnly Property TotalMinutes As Integer
        Get
            ' For example, 13:45 gives 60*13 + 45 = 825.
            Return 60 * Hour + Minute
        End Get
    End Property

    Public ReadOnly Property TotalSeconds As Integer
        Get
            ' For example, 01:02:03 gives 60*(60 + 2) + 3 = 3723.
            Return 60 * (60 * Hour + Minute) + [Second]
        End Get
    End Property

    '---- private stuff ----
    'these store the time value
    Protected _hours As Byte
    Protected _minutes As Byte
    Protected _seconds As Byte
End Class

''' <summary>
''' Calendar date stored as a Modified Julian Day number in a UInt16, written as two big-endian
''' bytes.
''' </summary>
Public Class IceDate
    Inherits IceType

    '---- constructors ----
    Public Sub New()
        ' Uses the local date.
        Dim t As Date = DateAndTime.Now
        setFromYMD(t.Year, t.Month, t.Day)
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        ' Does the same as Read: two bytes, high byte first.
        _mjd = IceType.GetU16(inStream)
    End Sub

    Public Sub New(ByVal iceDate As IceDate)
        copy(iceDate)
    End Sub

    Public Sub copy(ByVal iceDate As IceDate)
        ' A Nothing source sets MJD 0.
        If (Not iceDate Is Nothing) Then
            _mjd = iceDate._mjd
        Else
            _mjd = 0
        End If
    End Sub

    '---- static functions ----
    Public Function MjdToDate(ByVal mjd As UInt16) As DateTime
        Dim year As Integer, month As Integer, day As Integer, hour As Integer

        ' Z is the Julian Date at the midnight that starts the given day; for example, MJD 0 gives
        ' 2400000.5. Int(CDec(mjd)) is simply mjd.
        Dim Z As Double = Int(CDec(mjd)) + 2400000.5
        Dim A As Integer, B As Integer, C As Integer, D As Integer, E As Integer
        Dim F As Double

        A = Fix(Z)
        ' Z always ends in .5, so F comes out as exactly 1.0. The branch below therefore always
        ' runs, leaving F at 0 and A at mjd + 2400001, the day number the integer steps work on.
        F = Z - A + 0.5
        If (F >= 1.0) Then
            F -= 1.0
            A += 1
        End If

        hour = CInt(F * 24)

        ' These steps turn day number A into year, month and day using truncated divisions. Traced
        ' for MJD 0: A = 2400001, C = 67, B = 21445, D = 58, B = 292, E = 9, day = 292 - 275 = 17,
        ' month = 11, year = 100*18 + 58 = 1858, which is 17 November 1858.
        B = A + 68569
        C = Fix(+4.0 * B / 146097)
        B = Fix(CDec(B) - Int((146097 * C + 3) / 4))
        D = Fix(4000 * (B + 1) / 1461001)
        B = CType(B - Int(1461 * D / 4) + 31, Integer)
        E = Fix(80 * B / 2447)
        day = CInt(B - Int(2447 * CDec(E) / 80))
        ' B becomes 1 once E reaches 11, which takes 12 off the month and adds 1 to the year.
        B = Fix(E / 11)
        month = E + 2 - 12 * B
        year = 100 * (C - 49) + D + B
        ' The result has no time part, and its Kind is Unspecified.
        Return New DateTime(year, month, day)
    End Function

    Public Shared Function DateToMjd(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer) As UInt16
        ' With timezone set to 0, the adjustment below adds nothing.
        Const timezone As Double = 0
        Dim Y As Integer, M As Integer, D As Integer, Mjd As Double

        ' Process year
        Y = year
        M = month
        D = day

        ' Gregorian Calendar (post 1582)
        Mjd = 0

        ' J is -1 for January and February and 0 for March to December, so the first two months
        ' are counted at the end of the previous year in the sums below.
        Dim J As Integer = Math.Ceiling((M - 14) / 12)
        ' Traced for 1 January 2000: J = -1, and the terms give -32074 + 2483334 + 336 - 51 =
        ' 2451545.
        Mjd = CDec(D - 32075) + _
          Int(1461 * (Y + 4800 + J) / 4) + _
          Int(367 * (M - 2 - J * 12) / 12) - _
          3 * Int(Int(CDec(Y + 4900 + J) / 100) / 4)

        ' Remove timezone from date 
        Mjd += timezone / 24
        ' Subtracting 0.5 moves from the noon-based day number to midnight, and subtracting
        ' 2400000.5 then gives the MJD. For 1 January 2000 this is 2451545 - 0.5 - 2400000.5 =
        ' 51544.
        Mjd -= 0.5

        ' The result has to lie within UInt16's range of 0 to 65535 to be stored.
        Return CType(Mjd - 2400000.5, UInt16)
    End Function

    ''' <summary>
    ''' Each of these getters converts the whole MJD through MjdToDate and keeps one field of the
    ''' result.
    ''' </summary>
    Public Function getYear() As UInt32
        Return MjdToDate(_mjd).Year
    End Function

    Public Function getMonth() As UInt32
        Return MjdToDate(_mjd).Month
    End Function

    Public Function getDay() As UInt32
        Return MjdToDate(_mjd).Day
    End Function

    Public Sub setFromYMD(ByVal year As Integer, ByVal month As Integer, ByVal day As Integer)
        _mjd = DateToMjd(year, month, day)
    End Sub

    Public Function toDate() As DateTime
        Return MjdToDate(_mjd)
    End Function

    Public Function getMjd() As UInt16
        Return _mjd
    End Function

    Public Sub setMjd(ByVal mjd As UInt16)
        _mjd = mjd
    End Sub

    '---- IO functions ----
    Public Overrides Function Size() As Long
        ' Len of a UInt16 is 2.
        Return Len(_mjd)
    End Function

    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        _mjd = IceType.GetU16(inStream)
    End Sub

    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        IceType.PutU16(outStream, _mjd)
    End Sub

    '---- private stuff ----
    'this stores the date value as an MJD
    Protected _mjd As UInt16
End Class

''' <summary>
''' A date followed by a time, five bytes on the wire: two MJD bytes, then three BCD bytes.
''' </summary>
Public Class IceDateTime
    Inherits IceType

    '---- constructors ---- 
    Public Sub New()
        ' Both parts are created before FromDateTime fills them in from the UTC clock.
        _date = New IceDate()
        _time = New IceTime()
        FromDateTime(DateTime.UtcNow)
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        ' The construction order fixes the read order: the date's two bytes come before the time's
        ' three.
        _date = New IceDate(inStream)
        _time = New IceTime(inStream)
    End Sub

    Public Sub New(ByVal dt As IceDateTime)
        ' The parts must exist before copy runs, because copy writes into them.
        _date = New IceDate()
        _time = New IceTime()
        copy(dt)
    End Sub

    Public Sub copy(ByVal dt As IceDateTime)
        ' Unlike the parts' own copy methods, a Nothing source leaves the current value untouched
        ' here.
        If (Not dt Is Nothing) Then
            _date.copy(dt._date)
            _time.copy(dt._time)
        End If
    End Sub

    '---- IO functions ----
    Public Overrides Function Size() As Long
        Return _date.Size() + _time.Size()
    End Function

    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        _date.Read(inStream)
        _time.Read(inStream)
    End Sub

    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        _date.Write(outStream)
        _time.Write(outStream)
    End Sub

    '---- member access ----
    Public Sub FromDateTime(ByVal dt As DateTime)
        ' Fractions of a second are dropped and a local time is converted to UTC, as ToDateTime
        ' reads it; the time setters clamp as above.
        If dt.Kind = DateTimeKind.Local Then dt = dt.ToUniversalTime()
        _date.setFromYMD(dt.Year, dt.Month, dt.Day)
        _time.Hour = dt.Hour
        _time.Minute = dt.Minute
        _time.Second = dt.Second
    End Sub

    Public ReadOnly Property ToDateTime As DateTime
        Get
            Dim dv As DateTime = _date.toDate()
            ' Always marked UTC, as FromDateTime stores it.
            Return New DateTime(dv.Year, dv.Month, dv.Day, _time.Hour, _time.Minute, _time.Second, DateTimeKind.Utc)
        End Get
    End Property

    '---- private stuff ----
    'these store the time value
    Protected _date As IceDate
    Protected _time As IceTime
End Class

Public Class IceType
    ''' <summary>
    ''' The base key is the hash code as text. JobStatus replaces it with a key based on its job.
    ''' </summary>
    Public Overridable Function GetStorageKey() As String
        Return CStr(GetHashCode())
    End Function

    '---- constructors ----
    Public Sub New()
    End Sub

    '---- static members ----
    'bandwidth optimisation
    Public Const MIN_NEW_FORMAT_PROTO_VERSION As UInt16 = 2
    Public Const CUR_PROTO_VERSION As UInt16 = 2

    Public Shared Function GetU8(ByVal inStream As IO.Stream) As Byte
        ' ReadByte returns -1 at the end of the stream. Masking with &HFF turns that into 255, so
        ' reading past the end yields 0xFF bytes instead of an error.
        Return CType(inStream.ReadByte() And Lsb16, Byte)
    End Function

    Public Shared Sub PutU8(ByVal outStream As IO.Stream, ByVal val As Byte)
        outStream.WriteByte(val)
    End Sub

    Public Const Lsb16 As UInt16 = &HFF
    Public Shared Function GetU16(ByVal inStream As IO.Stream) As UInt16
        ' Big-endian: the first byte read is the high byte, so 0x12 followed by 0x34 gives 0x1234.
        Return CType((CInt(GetU8(inStream)) << 8) Or CInt(GetU8(inStream)), UInt16)
    End Function

    Public Shared Sub PutU16(ByVal outStream As IO.Stream, ByVal val As UInt16)
        ' Writes the high byte first, matching GetU16.
        PutU8(outStream, CType((Lsb16 And CInt((val >> 8))), Byte))
        PutU8(outStream, CType((Lsb16 And CInt(val)), Byte))
    End Sub

    Public Const Lsb32 As UInt32 = &HFF
    Public Shared Function GetU32(ByVal inStream As IO.Stream) As UInt32
        ' Reads four bytes, most significant first.
        Return (CType(GetU8(inStream), UInt32) << 24 Or _
                CType(GetU8(inStream), UInt32) << 16 Or _
                CType(GetU8(inStream), UInt32) << 8 Or _
                CType(GetU8(inStream), UInt32))
    End Function

    Public Shared Sub PutU32(ByVal outStream As IO.Stream, ByVal val As UInt32)
        PutU8(outStream, CType((Lsb32 And CLng(val >> 24)), Byte))
        PutU8(outStream, CType((Lsb32 And CLng(val >> 16)), Byte))
        PutU8(outStream, CType((Lsb32 And CLng(val >> 8)), Byte))
        PutU8(outStream, CType((Lsb32 And CLng(val)), Byte))
    End Sub

    Public Shared Function GetS32(ByVal inStream As IO.Stream) As Integer
        ' A first byte of 0x80 or more lands in the sign bit, so FF FF FF FE reads as -2.
        Return (CInt(GetU8(inStream)) << 24 Or _
                     CInt(GetU8(inStream)) << 16 Or _
                     CInt(GetU8(inStream)) << 8 Or _
                     CInt(GetU8(inStream)))
    End Function

    Public Shared Sub PutS32(ByVal outStream As IO.Stream, ByVal val As Integer)
        ' Shifting an Integer right keeps its sign, and the mask keeps only the low 8 bits of each
        ' shifted value, so -2 is written as FF FF FF FE.
        PutU8(outStream, CType((Lsb32 And CLng(val >> 24)), Byte))
        PutU8(outStream, CType((Lsb32 And CLng(val >> 16)), Byte))
        PutU8(outStream, CType((Lsb32 And CLng(val >> 8)), Byte))
        PutU8(outStream, CType((Lsb32 And CLng(val)), Byte))
    End Sub

    Public Const Lsb64 As UInt64 = &HFF
    Public Shared Function GetU64(ByVal inStream As IO.Stream) As UInt64
        ' Reads eight bytes, most significant first; LastTaskUID in the scheduler request uses
        ' this.
        Return (CType(GetU8(inStream), UInt64) << 56 Or _
                CType(GetU8(inStream), UInt64) << 48 Or _
                CType(GetU8(inStream), UInt64) << 40 Or _
                CType(GetU8(inStream), UInt64) << 32 Or _
                CType(GetU8(inStream), UInt64) << 24 Or _
                CType(GetU8(inStream), UInt64) << 16 Or _
                CType(GetU8(inStream), UInt64) << 8 Or _
                CType(GetU8(inStream), UInt64))
    End Function

    Public Shared Sub PutU64(ByVal outStream As IO.Stream, ByVal val As UInt64)
        PutU8(outStream, CType((Lsb64 And (val >> 56)), Byte))
        PutU8(outStream, CType((Lsb64 And (val >> 48)), Byte))
        PutU8(outStream, CType((Lsb64 And (val >> 40)), Byte))
        PutU8(outStream, CType((Lsb64 And (val >> 32)), Byte))
        PutU8(outStream, CType((Lsb64 And (val >> 24)), Byte))
        PutU8(outStream, CType((Lsb64 And (val >> 16)), Byte))
        PutU8(outStream, CType((Lsb64 And (val >> 8)), Byte))
        PutU8(outStream, CType((Lsb64 And val), Byte))
    End Sub

    'bcd <-> byte conversions
    Public Shared Function ToBcd(ByVal val As Byte) As Byte
        ' Puts the tens digit in the high nibble and the units digit in the low nibble, so 45
        ' becomes 0x45 (69). The tens digit is masked to 4 bits.
        Return CType(((val \ 10 And &HF) << 4) + ((val Mod 10) And &HF), Byte)
    End Function

    Public Shared Function FromBcd(ByVal val As Byte) As Byte
        ' The inverse of ToBcd: 0x45 gives 4*10 + 5 = 45.
        Return CType(((val >> 4) And &HF) * 10 + (val And &HF), Byte)
    End Function

    Public Shared Function GetString(ByVal inStream As IO.Stream) As String
        ' A 4-byte big-endian length comes first, and a length of 0 gives an empty string.
        Dim Length As UInt32 = GetU32(inStream)
        If Length > 0 Then

            Using buf As New IO.MemoryStream()
                ' The buffer is capped at 81920 bytes, so a large length prefix does not allocate
                ' everything at once; reads repeat until Length bytes have arrived.
                Dim chunk(CInt(Math.Min(Length, 81920UI)) - 1) As Byte
                Dim remaining As Long = Length
                While remaining > 0
                    Dim n As Integer = inStream.Read(chunk, 0, CInt(Math.Min(remaining, CLng(chunk.Length))))
                    ' Reaching the end of the stream stops the loop early, and only the bytes
                    ' received are returned.
                    If n <= 0 Then
                        Exit While
                    End If
                    buf.Write(chunk, 0, n)
                    remaining -= n
                End While

                ' GetBuffer can be longer than the data, hence the explicit length. ASCII decoding
                ' turns bytes above 127 into '?'.
                Return System.Text.Encoding.ASCII.GetString(buf.GetBuffer(), 0, CInt(buf.Length))
            End Using
        End If
        Return ""
    End Function

    Public Shared Sub PutString(ByVal outStream As IO.Stream, ByVal val As String)
        ' Nothing is written as length 0, which GetString reads back as an empty string, not
        ' Nothing.
        Dim Length As UInt32 = 0
        If (Not val Is Nothing) Then
            Length = CType(val.Length, UInt32)
        End If

        PutU32(outStream, Length)

        If (Not val Is Nothing) Then
            For Each c As Char In val.ToCharArray()
                ' Each character is written as one byte, so the prefix counts both characters and
                ' bytes.
                outStream.WriteByte(CType(Asc(c), Byte))
            Next
        End If
    End Sub

    'helper functions
    Public Shared Function SafeLength(ByVal s As String) As Integer
        If s Is Nothing Then
            Return 0
        End If
        Return s.Length
    End Function

    '---- IO functions ----
    Public Overridable Function Size() As Long
        ' The base type carries no content: its size is zero, and Read, Write and Dump do nothing.
        Return 0
    End Function

    Public Overridable Sub Read(ByVal inStream As IO.Stream)
    End Sub

    Public Overridable Sub Write(ByVal outStream As IO.Stream)
    End Sub

    Public Overridable Sub Dump(ByVal log As Logging.Logger)
    End Sub
End Class

''' <summary>
''' A list of records in which every member marked Synchronized locks on the collection instance, so
''' those members run one at a time for each collection; Count and Item take no lock. The New()
''' constraint lets Load create empty records and fill them from a file.
''' </summary>
Public Class IceTypeCollection(Of T As {IceType, New})
    Implements IEnumerable(Of T)

#Region "public members"
    'IEnumerable
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        ' The lock is held only while the enumerator is created, not while the caller iterates.
        Return _collection.GetEnumerator()
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Function GetEnumerator2() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _collection.GetEnumerator()
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Function Find(ByVal f As Predicate(Of T)) As T
        ' Returns Nothing when no item matches.
        Return _collection.Find(f)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Function First() As T
        ' Enumerable.First throws InvalidOperationException on an empty collection, and Last
        ' behaves the same way.
        Return _collection.First()
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Function Last() As T
        Return _collection.Last()
    End Function

    Public Shadows Function Count() As Integer
        Return _collection.Count
    End Function

    Public Shadows Function Item(ByVal i As Integer) As T
        Return _collection.Item(i)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub Remove(ByVal item As T)
        _collection.Remove(item)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub AddRange(ByVal item As IEnumerable(Of T))
        _collection.AddRange(item)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub Add(ByVal item As T)
        _collection.Add(item)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub AddReplace(ByVal item As T)
        ' Contains and Remove use the type's Equals, so an equal item is replaced and the new one
        ' moves to the end of the list.
        If _collection.Contains(item) Then
            _collection.Remove(item)
        End If
        _collection.Add(item)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub AddUnique(ByVal item As T)
        ' An item equal to one already held is dropped, and the existing item is kept.
        If Not _collection.Contains(item) Then
            _collection.Add(item)
        End If
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub AddUniqueRange(ByVal col As ICollection(Of T))
        For Each item As T In col
            ' Each item is checked against the growing list, so duplicates within col are added
            ' only once.
            If Not _collection.Contains(item) Then
                _collection.Add(item)
            End If
        Next
    End Sub

    'file helpers
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub SetFilename(ByVal path As String)
        _filename = path
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub Load()
        ' Until SetFilename has been called, Load and Save only log and return.
        If _filename Is Nothing Then
            Log.Debug("Filename is not set")
            Return
        End If

        Try
            'only load if file is non-zero length
            Dim fi As System.IO.FileInfo
            fi = New System.IO.FileInfo(_filename)
            ' A missing or empty file leaves the collection unchanged.
            If (Not fi.Exists OrElse (fi.Length = 0)) Then
                Return
            End If

            'parse the file
            Using fs As New System.IO.FileStream(_filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim total_size As Long = 0

                ' Records sit back to back with no count or separator, so each Read must consume
                ' exactly its own record; reading stops at the end of the file.
                While fs.Position < fs.Length
                    Dim entry As New T()
                    entry.Read(fs)

                    If Not entry Is Nothing Then
                        ' total_size adds up Size() for the log line; it does not count the bytes
                        ' actually read.
                        total_size += entry.Size()
                        ' Loading adds to the current contents, and records equal to ones already
                        ' held are skipped.
                        AddUnique(entry)
                    End If
                End While

                Log.Debug(String.Format("Read: [{0}] : {1} bytes", _filename, total_size))
            End Using
        Catch ex As Exception
            Log.Exception(ex, QuareTor.Logging.Logger.LogLevels.Error)
            Log.Debug("removing corrupted file: {0}", _filename)
            ' Any failure discards the whole file, but records added before the failure stay in
            ' the collection.
            IO.File.Delete(_filename)
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub Save()
        If _filename Is Nothing Then
            Log.Debug("Filename is not set")
            Return
        End If

        Try
            Dim fi As System.IO.FileInfo
            fi = New System.IO.FileInfo(_filename)

            ' The directory is created first so that a first save to a new path works.
            If Not System.IO.Directory.Exists(fi.DirectoryName) Then
                System.IO.Directory.CreateDirectory(fi.DirectoryName)
            End If

            ' Writing first to a uniquely named temp file in the same directory means a failure
            ' during writing leaves the existing file as it was. The temp file is copied over the
            ' target afterwards.
            Dim tmp As String = fi.DirectoryName & System.IO.Path.DirectorySeparatorChar & String.Format("{0}.tmp", System.Guid.NewGuid())
            Dim total_size As Long = 0

            'write the file to a buffer
            Using fs As New System.IO.FileStream(tmp, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Read)
                ' Records are written in list order, which is the order Load adds them back.
                For Each entry As T In _collection
                    entry.Write(fs)
                    total_size += entry.Size()
                Next
            End Using

            'overwrite the original file
            System.IO.File.Copy(tmp, _filename, True)
            'destroy the temp file
            System.IO.File.Delete(tmp)

            Log.Debug(String.Format("Wrote: [{0}] : {1} bytes", _filename, total_size))
        Catch ex As Exception
            Log.Exception(ex, QuareTor.Logging.Logger.LogLevels.Error)
        End Try
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shadows Sub Clear()
        _collection.Clear()
    End Sub

    ''' <summary>
    ''' Load, Save and the Synchronized members all work on this list, and subclasses can reach it
    ''' directly.
    ''' </summary>
    Protected _collection As List(Of T) = New List(Of T)()
    Protected _filename As String
#End Region
End Class

''' <summary>
''' A message string paired with a FilerJob, written as the string followed by the job.
''' </summary>
Public Class JobStatus
    Inherits IceType

    '---- constructors ----
    Public Sub New()
        ' Without a job, Size is 0 and Write emits nothing.
        _job = Nothing
    End Sub

    Public Sub New(ByVal job As FilerJob, ByVal message As String)
        _message = message
        _job = job
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        Read(inStream)
    End Sub

    '---- IO functions ----
    Public Overrides Function Size() As Long
        ' The 4 is the string length prefix; SafeLength counts a Nothing message as 0. Without a
        ' job nothing is written, so the size is 0.
        If _job Is Nothing Then Return 0
        Return 4 + SafeLength(_message) + _job.Size()
    End Function

    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        ' A status without a job leaves no bytes in the stream, while Read always consumes a
        ' string followed by a job.
        If _job Is Nothing Then
            Exit Sub
        End If

        PutString(outStream, _message)
        _job.Write(outStream)
    End Sub

    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        ' The order matches Write: the length-prefixed message, then the job record.
        _message = GetString(inStream)
        _job = New FilerJob(inStream)
    End Sub

    Public Overrides Sub Dump(ByVal log As Logging.Logger)
        If Not _job Is Nothing Then
            _job.Dump(log)
        End If
        If Not _message Is Nothing Then
            log.Debug("JobStatus({0})", _message)
        End If
    End Sub

    '---- member access ----
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property

    Public ReadOnly Property job() As FilerJob
        Get
            Return _job
        End Get
    End Property

    Public Overrides Function GetStorageKey() As String
        ' Statuses whose jobs share a storage key get the same key, prefixed with "j". Without a
        ' job, the hash code is used instead.
        If _job Is Nothing Then
            Return CStr(GetHashCode())
        Else
            Return String.Format("j{0}", _job.GetStorageKey)
        End If
    End Function

    '---- private stuff ----
    'this stores the job status
    Protected _message As String
    Protected _job As FilerJob
End Class
