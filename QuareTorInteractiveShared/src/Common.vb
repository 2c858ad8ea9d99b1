' Gathers the shared helpers used across the application: build and per-OS identity values, server
' URL builders, versioned data-file and registry locations, settings persistence, Base64 and
' stream copying, and reflection shortcuts. The URL builders read SpecialSettings and UserSettings
' on every call, so a changed override applies to the next URL built. GetAppPath and
' REGKEY_SETTINGS both use a Major.MajorRevision version segment, so the data folder and the
' settings key move together. The Log property builds its Logger lazily at a GetAppPath location.
' CheckUserAccess creates any missing data files and the logo cache folder, so it is meant to run
' before those files are used.
Option Strict On

Imports System.IO
Imports System.Security.Principal
Imports System.Text
Imports System.Windows.Forms
Imports QuareTor.Logging

Public Module Common

    Public Const BUILD_CONFIG As String = "For Windows 7"
    Public Const BUILD_TYPE As String = ""

    ''' <summary>
    ''' Evaluated once, when the module is first touched, from the running OS version; on a 6.1
    ''' system GetAppId returns 21.
    ''' </summary>
    Public ReadOnly QUARETOR_APPID As Integer = GetAppId()

    Public ReadOnly QUARETOR_APPNAME As String = GetAppName()

    Public Const QUARETOR_APPID_UNKNOWN As Integer = 0

    Public Const QUARETOR_APPID_XP As Integer = 7

    Public Const QUARETOR_APPID_VISTA As Integer = 13

    Public Const QUARETOR_APPID_WIN7 As Integer = 21
    Public Const QUARETOR_APPID_WIN8 As Integer = 23

    Public Const QUARETOR_APPNAME_UNKNOWN As String = "QuareTor Interactive Unknown"

    Public Const QUARETOR_APPNAME_XP As String = "QuareTor Interactive XP"

    Public Const QUARETOR_APPNAME_VISTA As String = "QuareTor Interactive Vista"

    Public Const QUARETOR_APPNAME_WIN7 As String = "QuareTor Interactive Win7"
    Public Const QUARETOR_APPNAME_WIN8 As String = "QuareTor Interactive Win8"
    Public ReadOnly REGKEY_SETTINGS As String = _
        String.Format("HKEY_CURRENT_USER\Software\QuareTor\Interactive\{0}.{1}",
                      My.Application.Info.Version.Major, My.Application.Info.Version.MajorRevision)

    Public Const ERROR_WAIT_MINUTES As Integer = 15

    Public Const QUARETOR_HOME_PAGE_PROD As String = "http://www.tvguide.example"

    Public Const QUARETOR_HOME_PAGE_TEST As String = "http://www.tvguide.example"

    Public Const QUARETOR_HOME_PAGE As String = "http://www.tvguide.example"

    Public Const ICE_SERVER_PROD As String = "epg-server.tvguide.example"

    Public Const ICE_SERVER_TEST As String = "epg-server.tvguide.example"

    Public Const ICE_SERVER As String = "epg-server.tvguide.example"

    ''' <summary>
    ''' These file names are relative; callers resolve them with GetAppPath into the versioned
    ''' common data folder.
    ''' </summary>
    Public Const FILE_LOG As String = "ice.log"
    Public Const FILE_EPG As String = "epg.mxf"
    Public Const FILE_CHANNELS As String = "channels.dat"
    Public Const FILE_MAPPINGS As String = "mappings.dat"
    Public Const FILE_SCHEDULER_INBOX As String = "scheduler_inbox.dat"
    Public Const FILE_SCHEDULER_OUTBOX As String = "scheduler_outbox.dat"
    Public Const FILE_SCHEDULER_QUEUE As String = "scheduler_queue.dat"
    Public Const FILE_SCHEDULER_EXCEPTIONS As String = "scheduler_exceptions.dat"

    Public Const PATH_LOGO_CACHE As String = "cache"

    Public Enum PaddingType
        None
        Soft
        Hard
        Smart
    End Enum

    ''' <summary>
    ''' Any value other than Soft, Hard or Smart yields none, including None itself and an undefined
    ''' integer cast to the enum.
    ''' </summary>
    Public Function PaddingTypeString(ByVal paddingType As PaddingType) As String
        Select Case paddingType
            Case PaddingType.Soft
                Return "soft"

            Case PaddingType.Hard
                Return "hard"

            Case PaddingType.Smart
                Return "smart"

            Case Else
                Return "none"
        End Select
    End Function


    Private _log As Logger


    Public Enum OSType
        Unknown
        WindowsXP
        WindowsVista
        Windows7
        Windows8
    End Enum

    ''' <summary>
    ''' Seeded from the millisecond of the current time, so only 1000 distinct seeds are possible;
    ''' every RandomNumberBetween call draws from this one instance.
    ''' </summary>
    Private ReadOnly _random As New Random(Now.Millisecond)

    Public Function GetProtocol() As String
        ' IIf returns Object, so CStr is needed under Option Strict.
        Return CStr(IIf(SpecialSettings.UseHttps, "https", "http"))
    End Function

    Public Function GetServer() As String
        ' IIf evaluates both arguments, so SpecialSettings.Server is read even when OverrideServer
        ' is off.
        Return CStr(IIf(SpecialSettings.OverrideServer, SpecialSettings.Server, ICE_SERVER))
    End Function

    Public Function GetIceLinkUrl() As String
        Return String.Format("{0}://{1}/pimp_server", GetProtocol, GetServer)
    End Function


    ''' <summary>
    ''' The values are inserted without URL-encoding, so messageType must already be valid in a
    ''' query string. app_version is the full four-part version and platform is the GetOSName token.
    ''' </summary>
    Public Function GetIceLinkUrlEx(messageType As String) As String
        Return String.Format("{0}://{1}/pimp_server?app_name={2}&app_version={3}&proto_version=2&platform={4}&message_type={5}",
             GetProtocol(), GetServer(), "quaretor_interactive", GetAppVersion(), GetOSName(), messageType)
    End Function


    Public Function GetEpgUrl() As String
        ' An override URL is returned as is, without the last_mod and logo parameters added below.
        If SpecialSettings.OverrideEpgUrl Then
            Return SpecialSettings.EpgUrl
        End If
        Dim url As String = String.Format("{0}://{1}/cgi-bin/epg3/iceguide.cgi?op=mxfguide", GetProtocol, GetServer)
        Dim lastSync As Date = TimeTable.GetLastSyncTime
        ' last_mod is added only once a sync later than the Unix epoch has been recorded; it is
        ' sent as local time in 14 digits, yyyyMMddHHmmss.
        If lastSync > TimeTable.UNIX_EPOCH Then
            url += String.Format("&last_mod={0}", lastSync.ToLocalTime.ToString("yyyyMMddHHmmss"))
        End If
        If UserSettings.ShowChannelLogos Then
            url += "&with_channel_logos=1"
        End If
        Return url
    End Function

    ''' <summary>
    ''' Fixed address: ignores both the protocol setting and the server override.
    ''' </summary>
    Public Function GetWebticketUrl() As String
        Return "http://www.tvguide.example/cgi-bin/epg2/webticket.cgi"
    End Function


    ''' <summary>
    ''' The Test and Prod variants keep the protocol setting but bypass the server override and the
    ''' extra query parameters of GetEpgUrl.
    ''' </summary>
    Public Function GetEpgUrl_Test() As String
        Return String.Format("{0}://{1}/cgi-bin/epg3/iceguide.cgi?op=mxfguide", GetProtocol, ICE_SERVER_TEST)
    End Function

    Public Function GetEpgUrl_Prod() As String
        Return String.Format("{0}://{1}/cgi-bin/epg3/iceguide.cgi?op=mxfguide", GetProtocol, ICE_SERVER_PROD)
    End Function


    ''' <summary>
    ''' Built from the current protocol and server rather than from QUARETOR_HOME_PAGE.
    ''' </summary>
    Public Function GetHomePage() As String
        Return String.Format("{0}://{1}", GetProtocol, GetServer)
    End Function

    Public Function GetDvbUrl() As String
        Return "https://www.tvguide.example/cgi-bin/epg3/webdvb.cgi"
    End Function


    ''' <summary>
    ''' Packs major and minor into one number: 6.1 gives 6*10+1 = 61, which is Windows7. An unlisted
    ''' version such as 10.0 gives 100 and falls to Unknown. The enum is returned as Integer.
    ''' </summary>
    Public Function GetOSType() As Integer
        Dim ver As System.Version = Environment.OSVersion.Version
        Select Case ver.Major * 10 + ver.Minor
            Case 51
                Return OSType.WindowsXP
            Case 60
                Return OSType.WindowsVista
            Case 61
                Return OSType.Windows7
            Case 62
                Return OSType.Windows8
            Case Else
                Return OSType.Unknown
        End Select
    End Function


    ''' <summary>
    ''' Tests the current process token against the built-in Administrators role; under UAC a token
    ''' that is not elevated does not count as a member.
    ''' </summary>
    Public Function IsAdmin() As Boolean
        Dim id As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As WindowsPrincipal = New WindowsPrincipal(id)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function


    ''' <summary>
    ''' Uses the same major*10+minor key as GetOSType and supplies the platform token for
    ''' GetIceLinkUrlEx.
    ''' </summary>
    Public Function GetOSName() As String
        Dim ver As System.Version = Environment.OSVersion.Version
        Select Case ver.Major * 10 + ver.Minor
            Case 51
                Return "WinXP"
            Case 60
                Return "Vista"
            Case 61
                Return "Win7"
            Case 62
                Return "Win8"
            Case Else
                Return "unknown"
        End Select
    End Function


    Public Function GetAppPath(Optional ByVal part As String = "") As String
        Dim path = Application.CommonAppDataPath
        Dim newVer As String = String.Format("{0}.{1}", My.Application.Info.Version.Major,
                                             My.Application.Info.Version.MajorRevision)
        Dim versionedPath = path.Replace(GetAppVersion(), newVer)
        Return CStr(IIf(String.IsNullOrEmpty(part), versionedPath, String.Format("{0}\{1}", versionedPath, part)))
    End Function


    ''' <summary>
    ''' Chosen by GetOSType; unlisted systems get QUARETOR_APPID_UNKNOWN, which is 0.
    ''' </summary>
    Public Function GetAppId() As Integer
        Select Case GetOSType()
            Case OSType.WindowsXP
                Return QUARETOR_APPID_XP
            Case OSType.WindowsVista
                Return QUARETOR_APPID_VISTA
            Case OSType.Windows7
                Return QUARETOR_APPID_WIN7
            Case OSType.Windows8
                Return QUARETOR_APPID_WIN8
            Case Else
                Return QUARETOR_APPID_UNKNOWN
        End Select
    End Function


    ''' <summary>
    ''' Chosen by GetOSType; unlisted systems get the Unknown name.
    ''' </summary>
    Public Function GetAppName() As String
        Select Case GetOSType()
            Case OSType.WindowsXP
                Return QUARETOR_APPNAME_XP
            Case OSType.WindowsVista
                Return QUARETOR_APPNAME_VISTA
            Case OSType.Windows7
                Return QUARETOR_APPNAME_WIN7
            Case OSType.Windows8
                Return QUARETOR_APPNAME_WIN7
            Case Else
                Return QUARETOR_APPNAME_UNKNOWN
        End Select
    End Function


    Public Function GetAppVersion() As String
        Return My.Application.Info.Version.ToString
    End Function


    ''' <summary>
    ''' MinorRevision is the low 16 bits of Revision: 5 for version 3.2.0.5.
    ''' </summary>
    Public Function GetAppMinorVersion() As Short
        Return My.Application.Info.Version.MinorRevision
    End Function


    ''' <summary>
    ''' Created on first access. If the Logger constructor throws, the error is swallowed and _log
    ''' stays Nothing, so the next access tries again. Callers must cope with a Nothing result, as
    ''' SaveSetting does with Log?.
    ''' </summary>
    Public ReadOnly Property Log() As Logger
        Get
            If (_log Is Nothing) Then
                Try
                    _log = New Logger(GetAppPath(FILE_LOG), True, True)
                Catch ex As System.Exception

                End Try
            End If
            Return _log
        End Get
    End Property


    ''' <summary>
    ''' Every file is opened with OpenOrCreate, so missing files are created empty. The loop stops
    ''' at the first failing file and returns False before the logo cache folder is made. Errors
    ''' from creating that folder are not caught and reach the caller.
    ''' </summary>
    Public Function CheckUserAccess() As Boolean
        For Each file As String In {FILE_LOG, FILE_EPG, FILE_MAPPINGS, FILE_CHANNELS,
                                           FILE_SCHEDULER_INBOX, FILE_SCHEDULER_QUEUE,
                                           FILE_SCHEDULER_OUTBOX}
            If Not CheckFilePermission(GetAppPath(file)) Then
                Return False
            End If
        Next
        Dim path As String
        For Each path In {PATH_LOGO_CACHE}
            If Not Directory.Exists(GetAppPath(path)) Then
                Directory.CreateDirectory(GetAppPath(path))
            End If
        Next
        Return True
    End Function


    Public Function CheckFilePermission(ByVal filename As String) As Boolean
        ' Restored in Finally so that the check leaves the process working directory as it found
        ' it.
        Dim savedDirectory As String = Environment.CurrentDirectory
        Try
            Using _
                stream = _
                    File.Open(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite,
                                               FileShare.ReadWrite)
                ' Returning inside Using disposes the stream before Finally runs. Because
                ' FileShare.ReadWrite is requested, the check can pass while another handle with
                ' compatible sharing holds the file open.
                Return (stream.CanRead AndAlso stream.CanWrite AndAlso stream.CanSeek)
            End Using
        Catch ex As System.Exception
            ' Any exception, such as a missing folder, denied access or a conflicting lock, counts
            ' as no permission.
            Return False
        Finally
            Directory.SetCurrentDirectory(savedDirectory)
        End Try
    End Function


    Public Function Encrypt(ByVal plainText As String) As String
        Return Crypt.Encrypt(plainText)
    End Function


    ''' <summary>
    ''' Any exception from Crypt.Decrypt becomes an empty string, so a failed decryption cannot be
    ''' told apart from an empty stored value.
    ''' </summary>
    Public Function Decrypt(ByVal cipherText As String) As String
        Try
            Return Crypt.Decrypt(cipherText)
        Catch ex As System.Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is missing and defaultValue when only the
    ''' value name is missing. Both cases, and any exception, end up returning defaultValue.
    ''' </summary>
    Public Function LoadSetting(ByVal name As String, Optional ByVal defaultValue As Object = Nothing) As Object
        Dim val As Object = Nothing
        Try
            val = My.Computer.Registry.GetValue(REGKEY_SETTINGS, name, defaultValue)
        Catch ex As System.Exception
            val = Nothing
        End Try
        Return IIf(val Is Nothing, defaultValue, val)
    End Function


    ''' <summary>
    ''' If the stored value cannot be converted to T, the exception is caught and defaultValue is
    ''' returned instead.
    ''' </summary>
    Public Function SafeLoadSetting(Of T)(ByVal name As String, ByVal defaultValue As T) As T
        Try
            Return CType(LoadSetting(name, defaultValue), T)
        Catch ex As System.Exception
            Return defaultValue
        End Try
    End Function


    ''' <summary>
    ''' A Nothing value is skipped, so any stored value stays as it was. SetValue creates the key
    ''' when it is absent and infers the registry value kind from the value's runtime type.
    ''' </summary>
    Public Sub SaveSetting(ByVal name As String, ByVal value As Object)
        Try
            If value IsNot Nothing Then
                My.Computer.Registry.SetValue(REGKEY_SETTINGS, name, value)
            End If
        Catch ex As System.Exception
            Log?.Error("Save setting: {0}", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Integer.Parse throws on Nothing, empty, non-numeric or out-of-range text such as 2147483648,
    ''' and each of these returns defaultValue. Surrounding whitespace and a leading sign are
    ''' accepted.
    ''' </summary>
    Public Function SafeToInteger(ByVal s As String, ByVal defaultValue As Integer) As Integer
        Try
            Return Integer.Parse(s)
        Catch
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' The upper bound is exclusive, so (1, 6) yields 1 to 5; a min greater than max throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function RandomNumberBetween(ByVal min As Integer, ByVal max As Integer) As Integer
        Return _random.Next(min, max)
    End Function

    Public Sub EncodeBase64Stream(ByVal src As IO.Stream, ByVal dst As IO.Stream)
        ' 57 bytes encode to exactly 76 Base64 characters (57 / 3 * 4), the MIME line length. A
        ' chunk whose length is not a multiple of 3 ends in = padding.
        Dim chunksize As Integer = 57
        Dim buf As Byte() = New Byte(chunksize - 1) {}
        Dim bytesRead As Integer = 0
        ' The writer is never disposed, so dst stays open and the Flush below is what pushes the
        ' buffered text out. This StreamWriter constructor writes UTF-8 with no byte order mark.
        Dim writer As New StreamWriter(dst)

        Do
            bytesRead = src.Read(buf, 0, buf.Length)
            If (bytesRead > 0) Then
                ' Each chunk read becomes its own line, ended by Environment.NewLine.
                writer.WriteLine(Convert.ToBase64String(buf, 0, bytesRead))
            End If
        Loop While bytesRead > 0
        writer.Flush()
    End Sub

    Public Sub EncodeBase64Stream(ByVal src As String, ByVal dst As IO.Stream, ByVal encoding As Encoding)
        ' A Nothing encoding falls back to UTF-8 before the text is turned into bytes.
        If (encoding Is Nothing) Then
            encoding = System.Text.Encoding.UTF8
        End If
        Using stream As New IO.MemoryStream(encoding.GetBytes(src))
            EncodeBase64Stream(stream, dst)
        End Using
    End Sub

    ''' <summary>
    ''' Assigns and returns the same value, so an assignment can sit inside an expression, for
    ''' example While InlineAssignHelper(n, s.Read(buf, 0, 10)) &gt; 0.
    ''' </summary>
    Public Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Copies from both streams' current positions until Read returns 0; dst is neither flushed nor
    ''' rewound.
    ''' </summary>
    Public Sub CopyStream(ByVal src As IO.Stream, ByVal dst As IO.Stream)
        Dim chunksize As Integer = 4096
        Dim buf As Byte() = New Byte(chunksize - 1) {}
        Dim bytesRead As Integer = 0

        Do
            bytesRead = src.Read(buf, 0, buf.Length)
            If (bytesRead > 0) Then
                dst.Write(buf, 0, bytesRead)
            End If
        Loop While bytesRead > 0
    End Sub


    ''' <summary>
    ''' GetProperty searches only the object's runtime type, public inherited members included.
    ''' Unlike the field helpers, it does not walk base classes, so a private property declared in a
    ''' base class is not found. A missing name raises ArgumentOutOfRangeException before
    ''' InvokeMember runs.
    ''' </summary>
    Public Sub SetPrivatePropertyValue(Of T)(ByVal obj As Object, ByVal propName As String, ByVal val As T)
        Dim objType As Type = obj.[GetType]()

        If (objType.GetProperty(propName,
                             Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic) _
                             Is Nothing) _
        Then
            Throw New ArgumentOutOfRangeException("propName",
                                                  String.Format("Property {0} was not found in Type {1}",
                                                                propName, obj.[GetType].FullName))
        End If

        objType.InvokeMember(propName,
                       Reflection.BindingFlags.SetProperty Or Reflection.BindingFlags.Instance Or
                       Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic,
                       Nothing,
                       obj, New Object() {val})
    End Sub


    Public Sub SetPrivateFieldValue(Of T)(ByVal obj As Object, ByVal propName As String, ByVal val As T)
        If (obj Is Nothing) Then
            Throw New ArgumentNullException("obj")
        End If

        Dim objType As Type = obj.[GetType]()
        Dim fi As Reflection.FieldInfo = Nothing
        ' Walks up BaseType because GetField with NonPublic does not return private fields
        ' declared in base classes. The most derived match wins.
        While _
            (fi Is Nothing AndAlso
             objType IsNot Nothing)
            fi =
                objType.GetField(propName,
                           Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                           Reflection.BindingFlags.NonPublic)
            objType = objType.BaseType
        End While

        If (fi Is Nothing) Then
            Throw New ArgumentOutOfRangeException("propName",
                                                  String.Format("Field {0} was not found in Type {1}", propName,
                                                                obj.[GetType].FullName))
        End If

        ' SetValue throws ArgumentException when val's type does not fit the field.
        fi.SetValue(obj, val)
    End Sub


    ''' <summary>
    ''' Assembly.Load takes an assembly display name. GetType needs the namespace-qualified type
    ''' name and returns Nothing when no such type exists.
    ''' </summary>
    Public Function GetPrivateType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim myAssembly = Reflection.Assembly.Load(assemblyName)
        If (myAssembly Is Nothing) Then
            Return Nothing
        End If

        Return myAssembly.GetType(typeName)
    End Function


    Public Function GetPrivateField(ByVal tt As Type, ByVal fieldName As String) As Object
        If (tt Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If
        If (String.IsNullOrEmpty(fieldName)) Then
            Throw New ArgumentNullException("fieldname")
        End If
        Dim fi As Reflection.FieldInfo = Nothing
        Dim t As Type = tt

        ' Same base-class walk as SetPrivateFieldValue, but Shared fields also match.
        While _
            (fi Is Nothing AndAlso
             t IsNot Nothing)
            fi =
                t.GetField(fieldName,
                           Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or
                           Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            t = t.BaseType
        End While
        If (fi Is Nothing) Then
            Throw New ArgumentOutOfRangeException("fieldName",
                                                  String.Format("Field {0} was not found in Type {1}", fieldName,
                                                                tt.FullName))
        End If
        ' Reads with a Nothing target, so the field found must be Shared.
        Return fi.GetValue(Nothing)
    End Function


    Public Sub InvokePrivateMethod(ByVal obj As Object, ByVal methodName As String, ByVal params As Object())
        If (obj Is Nothing) Then
            Throw New ArgumentNullException("obj")
        End If

        Dim t As Type = obj.[GetType]()
        Dim mi As Reflection.MethodInfo = Nothing
        ' Same base-class walk as the field helpers. GetMethod throws AmbiguousMatchException when
        ' one type declares several overloads of the name.
        While _
            (mi Is Nothing AndAlso
             t IsNot Nothing)
            mi =
                t.GetMethod(methodName,
                            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                            Reflection.BindingFlags.NonPublic)
            t = t.BaseType
        End While

        If (mi Is Nothing) Then
            Throw New ArgumentOutOfRangeException("methodName",
                                                  String.Format("Method {0} was not found in Type {1}", methodName,
                                                                obj.[GetType].FullName))
        End If

        ' The return value is discarded, and any exception thrown by the target method arrives
        ' wrapped in TargetInvocationException.
        mi.Invoke(obj, params)
    End Sub


    Public Function InvokePrivateStaticMethod(ByVal className As String, ByVal methodName As String,
                                              ByVal params As Object()) _
    As Object
        ' Without an assembly-qualified name, Type.GetType looks only in this assembly and
        ' mscorlib. Passing False makes a miss return Nothing, so the custom exception below can
        ' be thrown.
        Dim t As Type = Type.GetType(className, False)
        If (t Is Nothing) Then
            Throw New ArgumentOutOfRangeException("className", String.Format("Class {0} was not found", className))
        End If

        Const bindingFlags As Reflection.BindingFlags =
                  (Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or
                   Reflection.BindingFlags.NonPublic)

        ' Without FlattenHierarchy only Shared methods declared on this exact type are found;
        ' inherited Shared methods are not.
        Dim mi As Reflection.MethodInfo = t.GetMethod(methodName, bindingFlags)

        If (mi Is Nothing) Then
            Throw New ArgumentOutOfRangeException("methodName",
                                                  String.Format("Method {0} was not found in Type {1}", methodName,
                                                                className))
        End If

        ' The target argument is ignored for Shared methods; params must match the method's
        ' parameters.
        Return mi.Invoke(t, params)
    End Function


    Public Function InvokePrivateStaticMethod(ByVal className As String, ByVal memberName As String,
                                              ByVal methodName As String,
                                              ByVal params As Object()) _
    As Object
        Dim t As Type = Type.GetType(className, False)
        If (t Is Nothing) Then
            Throw New ArgumentOutOfRangeException("className", String.Format("Class {0} was not found", className))
        End If

        Const bindingFlags As Reflection.BindingFlags =
                  (Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or
                   Reflection.BindingFlags.NonPublic)

        ' Looks up Shared properties named memberName on the type and uses the first one found.
        Dim mis As Reflection.MemberInfo() = t.GetMember(memberName, Reflection.MemberTypes.Property, bindingFlags)

        If (mis Is Nothing OrElse mis.Length = 0) Then
            Throw New ArgumentOutOfRangeException("memberName",
                                                  String.Format("Member {0} was not found in Type {1} was not found",
                                                                memberName, className))
        End If

        Dim mi As Reflection.MemberInfo = mis(0)

        Select Case mi.MemberType
            Case Reflection.MemberTypes.Property
                Dim pi As Reflection.PropertyInfo = CType(mi, Reflection.PropertyInfo)
                ' Nothing is passed for both the target and the index arguments, so the property
                ' must be Shared and non-indexed.
                Return pi.GetValue(Nothing, Nothing)
            Case Reflection.MemberTypes.Field
                Dim fi As Reflection.FieldInfo = CType(mi, Reflection.FieldInfo)
                Return fi.GetValue(Nothing)
            Case Else
                Throw New ArgumentOutOfRangeException("memberName",
                                                  String.Format("Member {0} was not found in Type {1} was not found",
                                                                memberName, className))
        End Select

    End Function


    Public Function GetPrivateSharedPropertyValue(ByVal className As String, ByVal propName As String) As Object
        Dim t As Type = Type.GetType(className, False)
        If (t Is Nothing) Then
            Throw New ArgumentOutOfRangeException("className", String.Format("Class {0} was not found", className))
        End If

        Const bindingFlags As Reflection.BindingFlags =
                  (Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or
                   Reflection.BindingFlags.NonPublic)

        Dim pi As Reflection.PropertyInfo = t.GetProperty(propName, bindingFlags)

        If (pi Is Nothing) Then
            Throw New ArgumentOutOfRangeException("propName", String.Format("Method {0} was not found in Type {1}", propName, className))
        End If

        ' Invokes the getter with no target and no arguments, so the property must be Shared and
        ' non-indexed.
        Return pi.GetGetMethod().Invoke(Nothing, New Object() {})
    End Function

End Module
