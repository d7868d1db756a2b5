' Splits a listed person's name into first, middle and last parts, using a user-maintained table
' of irregular names that overrides the rule-based split. Load reads that table from a JSON file
' in the user's application data folder, or else builds empty columns. Load must run first because
' it sets the folder path Save writes to. ParseName strips a trailing "(yyyy)" year, then uses a
' stored override for the exact name if one exists, and otherwise applies comma or whitespace
' rules with known suffixes and surname particles. SetIrregular adds or replaces overrides in
' memory, and Save writes them back.
Imports System.IO
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Data

Public Class clsParser

    ''' <summary>
    ''' Set by Load and ends with a backslash, so FileName can be appended directly.
    ''' </summary>
    Private Shared appDataPath As String
    Private Const FileName As String = "Irregulars.json"

    ''' <summary>
    ''' Irregular names are keyed by the trimmed full name; Load replaces the whole table when it
    ''' deserializes the file.
    ''' </summary>
    Private Shared dt_Irregulars As New DataTable

    Public Structure sParsedName
        Dim FirstName As String
        Dim MiddleName As String
        Dim LastName As String
    End Structure

    ''' <summary>
    ''' Any part that no rule assigns stays Nothing rather than String.Empty, as happens for
    ''' whitespace-only input.
    ''' </summary>
    Public Shared Function ParseName(ListedName As String) As sParsedName
        Dim Result As New sParsedName

        Dim FullName As String = ListedName.Trim

        Try
            ' Only a trailing "(", four characters that IsNumeric accepts and ")" are removed, so
            ' "John Smith (1950)" becomes "John Smith"; the irregular lookup below then uses the
            ' stripped name.
            If FullName.EndsWith(")") Then FullName = clsParser.RemoveBirthYear(FullName)

            If NameIsIrregular(FullName) Then
                ' Single quotes are doubled to escape them in the Select filter, so a name like
                ' O'Brien still matches; the first matching row is used.
                Dim row As DataRow = dt_Irregulars.Select(String.Format("FullName = '{0}'", FullName.Replace("'", "''")))(0)
                Result.FirstName = row("FirstName")
                Result.MiddleName = row("MiddleName")
                Result.LastName = row("LastName")
                ' Exit Try skips the rule-based split and goes straight to the final Return.
                Exit Try
            End If

            ' Define known suffixes and surname particles.
            Dim suffixes As String() = {"Jr", "Jr.", "Sr", "Sr.", "II", "III", "IV", "V"}
            Dim particles As String() = {"af", "da", "de", "del", "della", "den", "der", "di", "du", "la", "le", "te", "van", "von"}

            ' Create HashSets for O(1) lookups, using a case-insensitive comparer.
            Dim suffixSet As New HashSet(Of String)(suffixes, StringComparer.OrdinalIgnoreCase)
            Dim particleSet As New HashSet(Of String)(particles, StringComparer.OrdinalIgnoreCase)

            ' Trim the input and handle empty or whitespace-only input.
            If String.IsNullOrWhiteSpace(FullName) Then
                Return Result
            End If

            Dim nameTrimmed As String = FullName.Trim()

            ' Case 1: If the name contains a comma, assume "Lastname, [First Middle...]" format.
            If nameTrimmed.Contains(",") Then
                ' For example, "Smith, John Paul Jr" gives surname Smith and given tokens John,
                ' Paul, Jr; Jr is moved as a suffix, giving First John, Middle Paul, Last "Smith
                ' Jr".
                Dim commaParts As String() = nameTrimmed.Split(","c)
                ' Trim spaces on each part.
                Dim trimmedParts = commaParts.Select(Function(p) p.Trim())

                ' Use the first non-empty part as the lastname.
                Dim lastnamePart = trimmedParts.Where(Function(p) p <> String.Empty).ToArray()
                ' If every part is empty, as with ",", this branch is skipped and the whitespace
                ' rules below run on the raw text.
                If lastnamePart.Length >= 1 Then
                    Dim lastname = lastnamePart(0)
                    ' If there's more than one comma, concatenate the remaining parts as the given name(s).
                    Dim givenNames As String = If(lastnamePart.Length > 1, String.Join(",", lastnamePart, 1, lastnamePart.Length - 1).Trim(), String.Empty)
                    ' Nothing after the comma, as in "Cher,", returns the lone part as FirstName.
                    If String.IsNullOrEmpty(givenNames) Then
                        Result.FirstName = lastname
                        Result.MiddleName = String.Empty
                        Result.LastName = String.Empty
                        Return Result
                    End If

                    Dim givenTokens = givenNames.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()

                    ' Use the precomputed suffix HashSet to check and remove a suffix.
                    Dim extractedSuffix As String = String.Empty
                    ' The suffix set is case-insensitive, so "jr" and "JR" are also moved onto the
                    ' surname.
                    If givenTokens.Count > 0 AndAlso suffixSet.Contains(givenTokens(givenTokens.Count - 1)) Then
                        extractedSuffix = givenTokens(givenTokens.Count - 1)
                        givenTokens.RemoveAt(givenTokens.Count - 1)
                    End If

                    ' Set the FirstName and MiddleName.
                    Result.FirstName = If(givenTokens.Count > 0, givenTokens(0), String.Empty)
                    If givenTokens.Count > 1 Then
                        Result.MiddleName = String.Join(" ", givenTokens.GetRange(1, givenTokens.Count - 1))
                    Else
                        Result.MiddleName = String.Empty
                    End If

                    ' Combine suffix into the lastname, if present.
                    Result.LastName = If(String.IsNullOrEmpty(extractedSuffix),
                                                  lastname,
                                                  String.Format("{0} {1}", lastname, extractedSuffix))
                    Return Result
                End If
            End If

            ' Case 2: No comma - assume "Firstname Middle(s) Lastname [Suffix]" format.
            ' Split the string by whitespace.
            Dim nameTokens As List(Of String) = nameTrimmed.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            If nameTokens.Count = 0 Then
                Return Result
            End If

            ' If only one token exists, assign it as the FirstName.
            If nameTokens.Count = 1 Then
                Result.FirstName = nameTokens(0)
                Result.MiddleName = String.Empty
                Result.LastName = String.Empty
                Return Result
            End If

            ' Extract suffix if the final token is one.
            Dim extractedSuffixLastname As String = String.Empty
            ' A trailing suffix is set aside and appended after the surname, so "Martin Luther
            ' King Jr" yields Last "King Jr" and Middle "Luther".
            If suffixSet.Contains(nameTokens(nameTokens.Count - 1)) Then
                extractedSuffixLastname = nameTokens(nameTokens.Count - 1)
                nameTokens.RemoveAt(nameTokens.Count - 1)
            End If

            ' Locate the beginning of the surname.
            ' Starting from the end, group tokens into the surname if they match a particle.
            Dim iLastname As Integer = nameTokens.Count - 1
            ' Move up to include particles in the surname.
            While iLastname > 1 AndAlso particleSet.Contains(nameTokens(iLastname - 1))
                iLastname -= 1
            End While

            ' Combine tokens from lastname's beginning to the end.
            Dim concatLastname As String = String.Join(" ", nameTokens.GetRange(iLastname, nameTokens.Count - iLastname))
            If Not String.IsNullOrEmpty(extractedSuffixLastname) Then
                concatLastname = String.Format("{0} {1}", concatLastname, extractedSuffixLastname)
            End If

            ' Set the parsed values.
            Result.FirstName = nameTokens(0)
            ' The middle name is every token between the first name and the start of the surname.
            If iLastname > 1 Then
                Result.MiddleName = String.Join(" ", nameTokens.GetRange(1, iLastname - 1))
            Else
                Result.MiddleName = String.Empty
            End If
            Result.LastName = concatLastname

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result

    End Function

    Private Shared Function RemoveBirthYear(ByVal fullName As String) As String

        Dim Result As String = fullName

        Try
            ' The length check guarantees that both substring offsets are in range before they are
            ' read.
            If fullName.Length > 6 AndAlso fullName.Substring(fullName.Length - 6, 1) = "(" AndAlso IsNumeric(fullName.Substring(fullName.Length - 5, 4)) Then
                Result = fullName.Substring(0, fullName.Length - 6).Trim()
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Result

    End Function

    Private Shared Sub InitializeTable()
        dt_Irregulars.Columns.Add("FullName", GetType(String))
        dt_Irregulars.Columns.Add("FirstName", GetType(String))
        dt_Irregulars.Columns.Add("MiddleName", GetType(String))
        dt_Irregulars.Columns.Add("LastName", GetType(String))
    End Sub

    Public Shared Sub Load()
        Try
            ' The folder is created if it is missing, so Save can write there later.
            appDataPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\PellaRa\TmdbInfo2\"
            If Not Directory.Exists(appDataPath) Then Directory.CreateDirectory(appDataPath)
            If File.Exists(appDataPath & FileName) Then
                dt_Irregulars = JsonConvert.DeserializeObject(Of DataTable)(File.ReadAllText(appDataPath & FileName))
            End If
            ' A missing file, or a deserialized table with no columns, gets the four string
            ' columns so that Select and NewRow have columns to use.
            If dt_Irregulars.Columns.Count = 0 Then InitializeTable()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub Save()
        Try
            ' The whole table is serialized with Json.NET and overwrites the file, which relies on
            ' appDataPath having been set by Load.
            Dim jsonString As String = JsonConvert.SerializeObject(dt_Irregulars)
            File.WriteAllText(appDataPath & FileName, jsonString)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the row for the trimmed FullName or adds a new one, so repeated calls for one name
    ''' do not add duplicates; all parts are stored trimmed and stay in memory until Save.
    ''' </summary>
    Public Shared Sub SetIrregular(FullName As String, FirstName As String, MiddleName As String, LastName As String)
        Try
            If NameIsIrregular(FullName.Trim) Then
                Dim row As DataRow = dt_Irregulars.Select(String.Format("FullName = '{0}'", FullName.Trim.Replace("'", "''")))(0)
                row("FirstName") = FirstName.Trim
                row("MiddleName") = MiddleName.Trim
                row("LastName") = LastName.Trim
            Else
                Dim row As DataRow = dt_Irregulars.NewRow
                row("FullName") = FullName.Trim
                row("FirstName") = FirstName.Trim
                row("MiddleName") = MiddleName.Trim
                row("LastName") = LastName.Trim
                dt_Irregulars.Rows.Add(row)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a parsed result, for example a ParseName result the caller has corrected, as the
    ''' override for FullName.
    ''' </summary>
    Public Shared Sub SetIrregular(FullName As String, Parsed As sParsedName)
        SetIrregular(FullName, Parsed.FirstName, Parsed.MiddleName, Parsed.LastName)
    End Sub

    ''' <summary>
    ''' Callers pass an already-trimmed name; on a Select error the error is shown and False is
    ''' returned.
    ''' </summary>
    Private Shared Function NameIsIrregular(FullName As String) As Boolean
        Dim Result As Boolean = False
        Try
            Result = dt_Irregulars.Select(String.Format("FullName = '{0}'", FullName.Replace("'", "''"))).Count > 0
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Result
    End Function

End Class
