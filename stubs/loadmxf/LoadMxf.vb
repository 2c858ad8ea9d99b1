' Stand-in for Windows Media Center's guide loader, %windir%\ehome\loadmxf.exe: reads an MXF guide
' file (providers, affiliates, guide images, programmes, services, schedule entries and lineups with
' their channels) into the Media Center stand-in's store. Usage: loadmxf [-v] -i <file>. Exit code
' 0 when the guide was loaded.
Module LoadMxf

    Function Main(ByVal args As String()) As Integer
        Dim fileArg As Integer = Array.IndexOf(args, "-i") + 1
        If fileArg = 0 OrElse fileArg >= args.Length Then
            Console.Error.WriteLine("usage: loadmxf [-v] -i <file>")
            Return 2
        End If
        Try
            Dim counts As String = Import(XDocument.Load(args(fileArg)).Root)
            If args.Contains("-v") Then Console.WriteLine("loadmxf: imported {0}", counts)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("loadmxf: {0}", ex.Message)
            Return 1
        End Try
    End Function

    Private Function Import(ByVal mxf As XElement) As String
        If mxf.Name.LocalName <> "MXF" Then Throw New IO.InvalidDataException("not an MXF file")
        Dim store As ObjectStore = ObjectStore.DefaultSingleton
        Dim providers As Dictionary(Of String, String) = mxf.Elements("Providers").Elements("Provider").ToDictionary(Function(p) p.@id, Function(p) p.@name)
        Dim programs, services, entries, channels As Integer

        For Each group As XElement In mxf.Elements("With")
            Dim provider As String = Nothing
            providers.TryGetValue(If(group.@provider, ""), provider)
            Dim affiliates As Dictionary(Of String, String) = group.Elements("Affiliates").Elements("Affiliate").ToDictionary(Function(a) a.@uid, Function(a) a.@name)
            Dim images As Dictionary(Of String, String) = group.Elements("GuideImages").Elements("GuideImage").ToDictionary(Function(i) i.@id, Function(i) i.@imageUrl)
            Dim ids As New Dictionary(Of String, String)

            For Each p As XElement In group.Elements("Programs").Elements("Program")
                Dim e As XElement = Upsert(store, "Program", p.@uid)
                e.@title = p.@title
                e.@episodeTitle = p.@episodeTitle
                ids(p.@id) = e.@id
                programs += 1
            Next

            For Each s As XElement In group.Elements("Services").Elements("Service")
                Dim e As XElement = Upsert(store, "Service", s.@uid)
                e.@name = s.@name
                e.@callSign = s.@callSign
                e.@affiliate = If(s.@affiliate Is Nothing OrElse Not affiliates.ContainsKey(s.@affiliate), Nothing, affiliates(s.@affiliate))
                e.@provider = provider
                e.@logo = If(s.@logoImage Is Nothing OrElse Not images.ContainsKey(s.@logoImage), Nothing, images(s.@logoImage))
                ids(s.@id) = e.@id
                services += 1
            Next

            ' An entry without a start time follows the one before it. The service's entries are
            ' replaced by the file's, keeping the id of an entry that starts at the same time.
            For Each list As XElement In group.Elements("ScheduleEntries")
                Dim service As String = ids(list.@service)
                Dim old As Dictionary(Of String, XElement) = store.All("ScheduleEntry").Where(Function(x) x.@service = service).ToDictionary(Function(x) x.@start)
                Dim kept As New HashSet(Of XElement)
                Dim start As Date
                For Each s As XElement In list.Elements("ScheduleEntry")
                    If s.@startTime IsNot Nothing Then start = Date.Parse(s.@startTime, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)
                    Dim key As String = start.ToString("yyyy-MM-ddTHH:mm:ssZ")
                    Dim e As XElement = Nothing
                    If Not old.TryGetValue(key, e) Then
                        e = store.Create("ScheduleEntry")
                        store.Add(e)
                    End If
                    start = start.AddSeconds(CInt(s.@duration))
                    e.@service = service
                    e.@program = ids(s.@program)
                    e.@start = key
                    e.@end = start.ToString("yyyy-MM-ddTHH:mm:ssZ")
                    kept.Add(e)
                    entries += 1
                Next
                For Each e As XElement In old.Values.Where(Function(x) Not kept.Contains(x))
                    store.Remove(e)
                Next
            Next

            For Each l As XElement In group.Elements("Lineups").Elements("Lineup")
                Dim lineup As XElement = Upsert(store, "Lineup", l.@uid)
                lineup.@name = l.@name
                For Each c As XElement In l.Elements("channels").Elements("Channel")
                    Dim e As XElement = Upsert(store, "Channel", c.@uid)
                    e.@lineup = lineup.@id
                    e.@service = ids(c.@service)
                    e.@number = c.@number
                    channels += 1
                Next
            Next
        Next

        store.Save()
        Return String.Format("{0} services, {1} programmes, {2} schedule entries, {3} channels", services, programs, entries, channels)
    End Function

    ''' <summary>
    ''' The store's element of this kind with this uid, made when there is none.
    ''' </summary>
    Private Function Upsert(ByVal store As ObjectStore, ByVal name As String, ByVal uid As String) As XElement
        Dim e As XElement = store.All(name).FirstOrDefault(Function(x) x.@uid = uid)
        If e Is Nothing Then
            e = store.Create(name)
            e.@uid = uid
            store.Add(e)
        End If
        Return e
    End Function

End Module
