' Builds cast and crew XML for movies and TV seasons from TMDb credits, then puts it on the
' clipboard or broadcasts it over XDMessaging channels. Every person line goes through SplitName
' for first, middle and last name, and through a birth-year lookup: the year counts only if
' g_ByData has an entry for the lowercased name and the person's TMDb birthday year starts one of
' its years. Crew entries are kept only when g_MapDataTable maps their department and job to
' exactly one credit type. Quotes become "&quot;" early, and ampersands are escaped once per
' finished block, so a piece must never be escaped twice.
Imports System.IO
Imports System.Text
Imports XDMessaging

Public Class clsProfilerData

    ''' <summary>
    ''' Joins name particles to the following word with "_", so the particle and surname later count
    ''' as one word; SplitName turns "_" back into spaces. A particle counts only with a space on
    ''' each side, so a leading particle is left alone. Example: "Ludwig van Beethoven" becomes
    ''' "Ludwig van_Beethoven".
    ''' </summary>
    Private Function CheckLastNameArticles(fullName As String) As String

        Dim Name As String = fullName
        Try

            Dim Articles() As String = {" de ", " von ", " af ", " di ", " van ", " der ", " den ", " st. ", " De ", " Von ", " Af ", " Di ", " Van ", " Der ", " Den ", " St. "}
            Dim Replacements() As String = {" de_", " von_", " af_", " di_", " van_", " der_", " den_", " st._", " De_", " Von_", " Af_", " Di_", " Van_", " Der_", " Den_", " St._"}
            ' Articles and Replacements are paired by index, so both arrays must keep the same
            ' length and order.
            For i As Integer = 0 To Articles.Count - 1 Step 1
                Name = Name.Replace(Articles(i), Replacements(i))
            Next i

            'These are last words in first name, second-last in last name.
            Dim secondLast() As String = {"von_den", "von_der", "Von_den", "Von_der", "Von_Den", "Von_Der", "van_den", "van_der", "Van_den", "Van_der", "Van_Den", "Van_Der", "de_la", "De_la", "De_La"}
            ' Compound particles come out of the first pass as one word, e.g. "Jan van der Berg"
            ' gives "Jan van_der Berg", because " der " no longer has a leading space; this step
            ' links them to the surname.
            Dim words() As String = Name.Split
            If words.Count > 2 Then
                Dim secLast As String = words(words.Count - 2)
                For i As Integer = 0 To secondLast.Count - 1 Step 1
                    If secLast = secondLast(i) Then
                        ' Example: words "Jan", "van_der", "Berg" give "Jan van_der_Berg". The
                        ' check runs only with more than two words, so a two-word name is never
                        ' changed.
                        Name = Name.Replace(String.Format("{0} ", secLast), String.Format("{0}_", secLast))
                    End If
                Next i

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        ' If an exception is reported, the name is returned as far as it was rewritten.
        Return Name

    End Function

    ''' <summary>
    ''' Changes the list in place: a trailing suffix is merged into the word before it, so it stays
    ''' part of the last name.
    ''' </summary>
    Private Sub checkLastNameSuffixes(listName As List(Of String))
        Try
            Dim Suffixes() As String = {"Jr", "Jr.", "Sr", "Sr.", "II", "III", "IV"}
            If Suffixes.Contains(listName(listName.Count - 1)) Then
                ' Example: "Martin", "Luther", "King", "Jr." becomes "Martin", "Luther", "King
                ' Jr.", so SplitName puts "King Jr." in LastName. The match is exact and
                ' case-sensitive.
                Dim newLast As String = String.Format("{0} {1}", listName(listName.Count - 2), listName(listName.Count - 1))
                listName.RemoveAt(listName.Count - 1)
                listName(listName.Count - 1) = newLast

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Returns one Credit element, or an empty string when the department and job match no row or
    ''' several rows; callers skip empty results.
    ''' </summary>
    Private Function FormatCrew(crewMember As TMDbLib.Objects.General.Crew) As String

        Dim CrewResult As String = String.Empty
        Try
            'Get Department and Job
            If g_MapDataTable Is Nothing Then

                ' The map table is read on first use and then shared through the global for all
                ' later calls.
                g_MapDataTable = ReadMapData()

            End If

            Dim department As String = crewMember.Department
            Dim job As String = crewMember.Job
            ' Single quotes are doubled because DataTable.Select takes a filter expression where a
            ' quote would end the string literal; a missing department or job is matched as empty.
            Dim Rows() As DataRow = g_MapDataTable.Select(String.Format("Department = '{0}' and Job = '{1}'", If(department, "").Replace("'", "''"), If(job, "").Replace("'", "''")))
            Dim CreditType As String = String.Empty
            Dim CreditSubType As String = String.Empty
            If Rows.Count = 1 Then
                CreditType = CStr(Rows(0).Item("CreditType"))
                CreditSubType = CStr(Rows(0).Item("CreditSubType"))

                'Resolve BirthYear
                Dim BirthYear As String = "0"
                ' The TMDb person request is sent only when the birth-year data knows the name,
                ' and .Result blocks until it answers.
                Dim Result As Global.BirthYear.clsByEntry = g_ByData.GetBirthYears(crewMember.Name.ToLower)
                If Not Result Is Nothing Then
                    Dim CrewData As TMDbLib.Objects.People.Person = g_Client.GetPersonAsync(crewMember.Id).Result
                    If CrewData.Birthday.HasValue Then
                        Dim SearchString As String = CStr(CrewData.Birthday.Value.Year)

                        ' Example: a birthday in 1956 gives "1956"; the first entry starting with
                        ' it sets BirthYear. If none starts with it, or no birthday is known, it
                        ' stays "0".
                        For Each item As String In Result.BirthYears
                            If item.StartsWith(SearchString) Then
                                BirthYear = SearchString
                                Exit For

                            End If

                        Next

                    End If

                End If

                ' Ampersands are not escaped here; the block builder that collects this line
                ' escapes them.
                Dim lSB As New Text.StringBuilder
                lSB.Append("<Credit ")
                lSB.Append(SplitName(crewMember.Name))
                lSB.Append(String.Format(" BirthYear=""{0}"" ", BirthYear))

                lSB.Append(String.Format("CreditType=""{0}"" ", CreditType))
                lSB.Append(String.Format("CreditSubtype=""{0}"" ", CreditSubType))
                lSB.Append("CreditedAs=""""/>")

                CrewResult = lSB.ToString

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return CrewResult

    End Function

    ''' <summary>
    ''' Returns the FirstName, MiddleName and LastName attributes as one string, or an empty string
    ''' if an exception is reported.
    ''' </summary>
    Private Function SplitName(Name As String) As String

        Dim Result As String = String.Empty

        Try
            Dim First As String = String.Empty
            Dim Middle As String = String.Empty
            Dim Last As String = String.Empty

            Name = CheckLastNameArticles(Name)

            ' Split with no arguments splits on whitespace, so the underscore-joined particles
            ' stay with their surname.
            Dim listName As List(Of String) = Name.Split.ToList

            'Check for suffixes (Jr, II etc)
            checkLastNameSuffixes(listName)

            'Split into first, middle and last name
            Select Case listName.Count
                Case 1
                    First = listName(0)

                Case 2
                    First = listName(0)
                    Last = listName(1)

                ' With three or more words the first and last are taken out and the rest joined by
                ' spaces as the middle name. Example: "Hans Peter von_der_Berg" gives First
                ' "Hans", Middle "Peter", Last "von der Berg".
                Case Else
                    First = listName(0)
                    Last = listName(listName.Count - 1)

                    listName.RemoveAt(listName.Count - 1)
                    listName.RemoveAt(0)
                    Middle = String.Join(" ", listName.ToArray)

            End Select

            ' Underscores become spaces again. Quotes become "&quot;" because the values sit
            ' inside double-quoted attributes.
            First = First.Replace("_", " ").Replace("""", "&quot;")
            Middle = Middle.Replace("_", " ").Replace("""", "&quot;")
            Last = Last.Replace("_", " ").Replace("""", "&quot;")

            Result = String.Format("FirstName=""{0}"" MiddleName=""{1}"" LastName=""{2}""", First, Middle, Last)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return Result

    End Function


    ''' <summary>
    ''' True only when the registry key exists, its InstallVersion is at least the minimum version
    ''' in the code, and a process with the given name is running.
    ''' </summary>
    Public Function CastCrewCheckRunning() As Boolean

        Dim IsRunning As Boolean = False
        Try
            Using RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\PellaRa\CastCrewCheck")
                If Not RegKey Is Nothing Then
                    Dim Installed As String = CStr(RegKey.GetValue("InstallVersion", "0.0.0.0"))
                    If New Version(Installed) >= New Version("3.1.1") Then
                        IsRunning = Process.GetProcessesByName("CastCrewCheck").Count > 0
                    End If

                End If
            End Using

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return IsRunning

    End Function

    ''' <summary>
    ''' The whole cast XML replaces the clipboard text; WPF Clipboard needs to be called from an STA
    ''' thread.
    ''' </summary>
    Public Sub CopyMovieCast(Movie As TMDbLib.Objects.Movies.Movie)

        Try
            System.Windows.Clipboard.SetText(BuildCastData(Movie))

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub

    Public Sub CopyMovieCrew(Movie As TMDbLib.Objects.Movies.Movie)

        Try
            System.Windows.Clipboard.SetText(BuildCrewData(Movie))

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other copy methods this uses no clipboard: both blocks are broadcast, cast first
    ''' and then crew, on separate channels.
    ''' </summary>
    Public Sub CopyMovieBoth(Movie As TMDbLib.Objects.Movies.Movie)

        Try
            Dim CastInfo As String = BuildCastData(Movie)
            Dim CrewInfo As String = BuildCrewData(Movie)

            ' A new client and broadcaster are created on each call, in HighPerformanceUI mode.
            Dim XDC As IXDBroadcaster = New XDMessagingClient().Broadcasters.GetBroadcasterForMode(XDTransportMode.HighPerformanceUI)
            XDC.SendToChannel("SolmezaCast", CastInfo)
            XDC.SendToChannel("SolmezaCrew", CrewInfo)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Produces the complete cast document: declaration, root, title, one Actor line per credit in
    ''' TMDb order, and closing tags. If an exception is reported partway, the text built so far is
    ''' still returned.
    ''' </summary>
    Private Function BuildCastData(Movie As TMDbLib.Objects.Movies.Movie) As String

        Dim Result As New StringBuilder
        Try
            Result.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            Result.AppendLine("<CastInformation>")
            ' The title only gets its quotes turned to "&quot;" here; its ampersands are escaped
            ' with the rest of the block on return.
            Result.AppendLine(String.Format("<Title>{0}</Title>", Movie.Title.Replace("""", "&quot;")))
            Result.AppendLine("<Actors>")
            For Each member As TMDbLib.Objects.Movies.Cast In Movie.Credits.Cast
                Result.AppendLine(FormatMovieCast(member))
            Next
            Result.AppendLine("</Actors>")
            Result.AppendLine("</CastInformation>")


        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        ' Example: the title "Fast & Furious" ends up as "Fast &amp; Furious", while each "&quot;"
        ' made earlier stays as written.
        Return Result.ToString.Replace("&", "&amp;").Replace("&amp;quot;", "&quot;")

    End Function

    ''' <summary>
    ''' Same layout as BuildCastData, but under Credits, and only crew whose department and job map
    ''' to a credit type are included.
    ''' </summary>
    Private Function BuildCrewData(Movie As TMDbLib.Objects.Movies.Movie) As String

        Dim Result As New StringBuilder
        Try
            Result.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            Result.AppendLine("<CrewInformation>")
            Result.AppendLine(String.Format("<Title>{0}</Title>", Movie.Title.Replace("""", "&quot;")))
            Result.AppendLine("<Credits>")
            For Each member As TMDbLib.Objects.General.Crew In Movie.Credits.Crew
                Dim newCrew As String = FormatCrew(member)
                If newCrew <> String.Empty Then
                    Result.AppendLine(newCrew)
                End If
            Next
            Result.AppendLine("</Credits>")
            Result.AppendLine("</CrewInformation>")


        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return Result.ToString.Replace("&", "&amp;").Replace("&amp;quot;", "&quot;")

    End Function

    ''' <summary>
    ''' Parses TMDb character text into Role, Voice and Uncredited attributes for one movie actor.
    ''' </summary>
    Private Function FormatMovieCast(castMember As TMDbLib.Objects.Movies.Cast) As String

        Dim CastResult As String = String.Empty
        Try

            Dim IsVoice As Boolean = False
            Dim IsUncredited As Boolean = False
            ' "(uncredited)" is stripped before the voice checks. That lets "Narrator
            ' (voice) (uncredited)" give Role "Narrator" with both flags true.
            Dim Role As String = castMember.Character.Replace("""", "&quot;")
            If Role.Trim.EndsWith("(uncredited)") Then
                IsUncredited = True
                Role = Role.Replace("(uncredited)", "").Trim
            End If

            'Detect voice
            If Role.EndsWith("(voice)") Then
                IsVoice = True
                Role = Role.Replace("(voice)", "").Trim

            End If

            ' The plain "(voice)" check runs first; "(singing voice)" does not end with "(voice)",
            ' so it is only removed here. Replace removes every occurrence, not just the trailing
            ' one.
            If Role.EndsWith("(singing voice)") Then
                IsVoice = True
                Role = Role.Replace("(singing voice)", "").Trim

            End If

            Dim BirthYear As String = "0"
            ' Same birth-year resolution as in FormatCrew: "0" unless the lookup and the TMDb
            ' birthday agree on the year.
            Dim Result As Global.BirthYear.clsByEntry = g_ByData.GetBirthYears(castMember.Name.ToLower)
            If Not Result Is Nothing Then
                Dim CastData As TMDbLib.Objects.People.Person = g_Client.GetPersonAsync(castMember.Id).Result
                If CastData.Birthday.HasValue Then
                    Dim SearchString As String = CStr(CastData.Birthday.Value.Year)

                    For Each item As String In Result.BirthYears
                        If item.StartsWith(SearchString) Then
                            BirthYear = SearchString
                            Exit For

                        End If

                    Next

                End If

            End If

            Dim lSB As New Text.StringBuilder
            lSB.Append("<Actor ")
            lSB.Append(SplitName(castMember.Name))
            lSB.Append(String.Format(" BirthYear=""{0}"" ", BirthYear))

            lSB.Append(String.Format("Role=""{0}"" ", Role))
            lSB.Append("CreditedAs="""" ")
            ' Voice and Uncredited are written as lowercase "true"/"false", while Puppeteer is
            ' always the fixed text "False".
            lSB.Append(String.Format("Voice=""{0}"" ", IsVoice.ToString.ToLower))
            lSB.Append(String.Format("Uncredited=""{0}"" ", IsUncredited.ToString.ToLower))
            lSB.Append("Puppeteer=""False""/>")

            CastResult = lSB.ToString

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return CastResult

    End Function

    ''' <summary>
    ''' Runs CopyTelevision twice for the same seasons, cast then crew, and broadcasts both; each
    ''' run fetches the seasons from TMDb again.
    ''' </summary>
    Public Sub CopyAllTelevision(Show As TMDbLib.Objects.TvShows.TvShow, SeasonNumbers As List(Of Integer))
        Try
            CopyTelevision(Show, SeasonNumbers, True, True)
            CopyTelevision(Show, SeasonNumbers, False, True)

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Builds one cast or crew document for the chosen seasons. It is sent to a broadcast channel
    ''' when ToCastCrewCheck is set, otherwise it goes to the clipboard.
    ''' </summary>
    Public Sub CopyTelevision(Show As TMDbLib.Objects.TvShows.TvShow, SeasonNumbers As List(Of Integer), CopyCast As Boolean, ToCastCrewCheck As Boolean)
        Try
            Dim TvCast As New Text.StringBuilder

            Dim ListOfSeasons As New List(Of TMDbLib.Objects.Search.SearchTvSeason)

            ' Seasons come out in the order of Show.Seasons, not of SeasonNumbers, and a number
            ' given twice still adds its season once.
            For Each Item As TMDbLib.Objects.Search.SearchTvSeason In Show.Seasons
                If SeasonNumbers.Contains(Item.SeasonNumber) Then
                    ListOfSeasons.Add(Item)

                End If

            Next

            TvCast.AppendLine(GetTvPreamble(Title:=Show.Name, IsCast:=CopyCast))

            For Each Season As TMDbLib.Objects.Search.SearchTvSeason In ListOfSeasons
                Dim Title As String = Season.Name
                ' Example: "Specials" becomes "Season Specials", while "Season 2" stays as it is.
                ' The check is case-sensitive.
                If Not Title.Contains("Season") Then
                    Title = String.Format("Season {0}", Title)

                End If

                ' This caption is escaped here because the finished TV document is never escaped
                ' as a whole; only the season blocks escape their own text.
                TvCast.AppendLine($"<Divider Caption = ""{Title.Replace("&", "&amp;").Replace("""", "&quot;")}"" Type=""Episode""/>")

                If CopyCast Then
                    TvCast.Append(GetSeasonCast(ShowID:=CStr(Show.Id), SeasonNumber:=Season.SeasonNumber))

                Else
                    TvCast.Append(GetSeasonCrew(ShowID:=CStr(Show.Id), SeasonNumber:=Season.SeasonNumber))

                End If

            Next

            'Ready
            TvCast.AppendLine(GetTvPostamble(isCast:=CopyCast))
            ' The channel follows CopyCast, so a cast document never goes to the crew channel.
            If ToCastCrewCheck Then
                Dim XDC As IXDBroadcaster = New XDMessagingClient().Broadcasters.GetBroadcasterForMode(XDTransportMode.HighPerformanceUI)
                If CopyCast Then
                    XDC.SendToChannel("SolmezaCast", TvCast.ToString)
                Else
                    XDC.SendToChannel("SolmezaCrew", TvCast.ToString)
                End If

            Else
                System.Windows.Clipboard.SetText(TvCast.ToString)

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors FormatMovieCast for the TV cast type, with the same role parsing, birth-year lookup
    ''' and attribute layout; ampersands are left for GetSeasonCast to escape.
    ''' </summary>
    Private Function FormatTvCast(castMember As TMDbLib.Objects.TvShows.Cast) As String

        Dim CastResult As String = String.Empty
        Try
            Dim IsVoice As Boolean = False
            Dim IsUncredited As Boolean = False
            Dim Role As String = castMember.Character.Replace("""", "&quot;")
            If Role.Trim.EndsWith("(uncredited)") Then
                IsUncredited = True
                Role = Role.Replace("(uncredited)", "").Trim
            End If

            'Detect voice
            If Role.EndsWith("(voice)") Then
                IsVoice = True
                Role = Role.Replace("(voice)", "").Trim

            End If

            If Role.EndsWith("(singing voice)") Then
                IsVoice = True
                Role = Role.Replace("(singing voice)", "").Trim

            End If

            Dim BirthYear As String = "0"
            Dim Result As Global.BirthYear.clsByEntry = g_ByData.GetBirthYears(castMember.Name.ToLower)
            If Not Result Is Nothing Then
                Dim CastData As TMDbLib.Objects.People.Person = g_Client.GetPersonAsync(castMember.Id).Result
                If CastData.Birthday.HasValue Then
                    Dim SearchString As String = CStr(CastData.Birthday.Value.Year)

                    For Each item As String In Result.BirthYears
                        If item.StartsWith(SearchString) Then
                            BirthYear = SearchString
                            Exit For

                        End If

                    Next

                End If

            End If

            Dim lSB As New Text.StringBuilder
            lSB.Append("<Actor ")
            lSB.Append(SplitName(castMember.Name))
            lSB.Append(String.Format(" BirthYear=""{0}"" ", BirthYear))

            lSB.Append(String.Format("Role=""{0}"" ", Role))
            lSB.Append("CreditedAs="""" ")
            lSB.Append(String.Format("Voice=""{0}"" ", IsVoice.ToString.ToLower))
            lSB.Append(String.Format("Uncredited=""{0}"" ", IsUncredited.ToString.ToLower))
            lSB.Append("Puppeteer=""False""/>")

            CastResult = lSB.ToString

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return CastResult

    End Function

    ''' <summary>
    ''' Fetches one season with its credits in a single blocking request and writes, for each
    ''' episode, a divider, the season-level cast and then that episode's guest stars.
    ''' </summary>
    Private Function GetSeasonCast(ShowID As String, SeasonNumber As Integer) As String

        Dim TvCast As New Text.StringBuilder
        Try

            'Get Season
            Dim Season As TMDbLib.Objects.TvShows.TvSeason = g_Client.GetTvSeasonAsync(CInt(ShowID), SeasonNumber, TMDbLib.Objects.TvShows.TvSeasonMethods.Credits).Result

            For Each Episode As TMDbLib.Objects.Search.TvSeasonEpisode In Season.Episodes
                Dim firstPart As String = $"{Episode.EpisodeNumber}."
                Dim line As String = Episode.Name.Replace("""", "&quot;")
                ' Example: episode 3 named "Pilot" becomes "3. Pilot"; a name already starting
                ' with "3." is left unchanged.
                If Not line.StartsWith(firstPart) Then
                    line = $"{firstPart} {line}"

                End If

                TvCast.AppendLine($"<Divider Caption = ""{line}"" Type=""Episode""/>")

                'Standard cast
                For Each CastMember As TMDbLib.Objects.TvShows.Cast In Season.Credits.Cast
                    ' The season-level cast is repeated under every episode, so each episode
                    ' carries the full regular cast.
                    TvCast.AppendLine(FormatTvCast(castMember:=CastMember))

                Next

                'Guest stars
                If Episode.GuestStars.Count > 0 Then
                    ' The Guest stars group divider is optional and only written when the episode
                    ' has guest stars.
                    If clsSettings.UseGuestDivider Then
                        TvCast.AppendLine("<Divider Caption = ""Guest stars"" Type=""Group""/>")

                    End If

                    For Each CastMember As TMDbLib.Objects.TvShows.Cast In Episode.GuestStars
                        TvCast.AppendLine(FormatTvCast(castMember:=CastMember))

                    Next

                End If

            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try


        ' Escapes every "&" in the block and then restores the "&quot;" that this turned into
        ' "&amp;quot;". Example: Role "Tom & "Jerry"" ends up as "Tom &amp; &quot;Jerry&quot;".
        Return TvCast.ToString.Replace("&", "&amp;").Replace("&amp;quot;", "&quot;")

    End Function

    ''' <summary>
    ''' Crew counterpart of GetSeasonCast: under each episode divider it lists the season crew and
    ''' then the episode's own crew, skipping people FormatCrew cannot map.
    ''' </summary>
    Private Function GetSeasonCrew(ShowID As String, SeasonNumber As Integer) As String

        Dim TvCrew As New Text.StringBuilder
        Try

            'Get Season
            Dim Season As TMDbLib.Objects.TvShows.TvSeason = g_Client.GetTvSeasonAsync(CInt(ShowID), SeasonNumber, TMDbLib.Objects.TvShows.TvSeasonMethods.Credits).Result

            For Each Episode As TMDbLib.Objects.Search.TvSeasonEpisode In Season.Episodes
                Dim firstPart As String = $"{Episode.EpisodeNumber}."
                Dim line As String = Episode.Name.Replace("""", "&quot;")
                If Not line.StartsWith(firstPart) Then
                    line = $"{firstPart} {line}"

                End If

                TvCrew.AppendLine($"<Divider Caption = ""{line}"" Type=""Episode""/>")

                'Standard crew
                For Each CrewMember As TMDbLib.Objects.General.Crew In Season.Credits.Crew
                    ' FormatCrew is called again to get the line that is appended, so a mapped
                    ' crew member's TMDb person request can run twice.
                    If FormatCrew(CrewMember) <> String.Empty Then
                        TvCrew.AppendLine(FormatCrew(CrewMember))
                    End If

                Next

                'Crew listed in episode
                For Each CrewMember As TMDbLib.Objects.General.Crew In Episode.Crew
                    If FormatCrew(CrewMember) <> String.Empty Then
                        TvCrew.AppendLine(FormatCrew(CrewMember))
                    End If

                Next

            Next

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try


        ' The episode captions and crew lines are escaped together here, which is why FormatCrew
        ' and SplitName leave ampersands alone.
        Return TvCrew.ToString.Replace("&", "&amp;").Replace("&amp;quot;", "&quot;")

    End Function

    ''' <summary>
    ''' Closes the elements opened by GetTvPreamble, so both must be called with the same cast or
    ''' crew flag.
    ''' </summary>
    Private Function GetTvPostamble(isCast As Boolean) As String

        Dim Result As String = String.Empty
        If isCast Then
            Result = "</Actors>" & vbNewLine &
                            "</CastInformation>"

        Else
            Result = "</Credits>" & vbNewLine &
                        "</CrewInformation>"


        End If

        Return Result

    End Function

    ''' <summary>
    ''' Opens the TV document up to the Actors or Credits element, which GetTvPostamble later
    ''' closes.
    ''' </summary>
    Private Function GetTvPreamble(Title As String, IsCast As Boolean) As String

        Dim TvCrew As New StringBuilder
        Try
            TvCrew.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            If IsCast Then
                TvCrew.AppendLine("<CastInformation>")

                ' The title escapes both ampersands and quotes itself, since this preamble is
                ' never part of a block that is escaped afterwards.
                TvCrew.AppendLine($"<Title>{Title.Replace("&", "&amp;").Replace("""", "&quot;")}</Title>")

                TvCrew.AppendLine("<Actors>")

            Else
                TvCrew.AppendLine("<CrewInformation>")

                TvCrew.AppendLine($"<Title>{Title.Replace("&", "&amp;").Replace("""", "&quot;")}</Title>")

                TvCrew.AppendLine("<Credits>")

            End If

        Catch ex As Exception
            clsError.ShowError(ex)

        End Try

        Return TvCrew.ToString

    End Function


End Class
