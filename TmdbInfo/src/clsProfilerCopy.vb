' Turns cast and crew DataTables into XML documents and hands them off. CopyBoth sends both
' documents over two XDMessaging broadcast channels, while CopyCast and CopyCrew each put one
' document on the clipboard. Each public method first stores the title in m_Title, which the
' builders read for the Title element. Crew output depends on g_MapDataTable, which ReadMapData
' loads on first need. Each crew role is looked up by the map table's Job column and is written
' only when exactly one map row matches. In both documents, rows whose Fname is EPISODE become
' Divider elements captioned with their Mname value.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports System.Data
Imports XDMessaging
Imports System.Windows

Public Class clsProfilerCopy

    ''' <summary>
    ''' Passes the title from the public entry points to the builders instead of a parameter, so it
    ''' must be set before any Build call.
    ''' </summary>
    Private Shared m_Title As String

    Public Shared Sub CopyBoth(ByRef CastTable As DataTable, ByRef CrewTable As DataTable, Title As String)

        Dim CastData As String
        Dim CrewData As String

        Try

            m_Title = Title

            ' Loaded once and then reused by every later crew build.
            If g_MapDataTable Is Nothing Then
                g_MapDataTable = ReadMapData()
            End If

            CastData = BuildCastData(CastTable)
            CrewData = BuildCrewData(CrewTable)

            Dim Client As New XDMessagingClient
            Dim Broadcaster As IXDBroadcaster

            ' Cast is sent before crew, on separate channels, so a listener can tell the two
            ' documents apart by channel.
            Broadcaster = Client.Broadcasters.GetBroadcasterForMode(XDTransportMode.HighPerformanceUI)

            Broadcaster.SendToChannel("SolmezaCast", CastData)
            Broadcaster.SendToChannel("SolmezaCrew", CrewData)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs no map table, since cast rows are never looked up against it.
    ''' </summary>
    Public Shared Sub CopyCast(CastTable As DataTable, Title As String)

        Dim CastData As String

        Try

            m_Title = Title

            CastData = BuildCastData(CastTable)

            Clipboard.SetText(CastData)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub CopyCrew(CrewTable As DataTable, Title As String)

        Dim CrewData As String

        Try

            m_Title = Title

            If g_MapDataTable Is Nothing Then
                g_MapDataTable = ReadMapData()
            End If

            CrewData = BuildCrewData(CrewTable)

            Clipboard.SetText(CrewData)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Shared Function AppendData(Tag As String, Data As String) As String

        Dim Credit As String = String.Empty

        Try

            ' Yields one attribute with a trailing space, so successive calls separate themselves:
            ' AppendData("Role", "Tom & Jerry") gives Role="Tom &amp; Jerry" followed by a space.
            ' On an exception it returns an empty string and the attribute is dropped.
            Credit = Tag & "=""" & XmlEscape(Data) & Chr(34) & " "

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Credit

    End Function

    ''' <summary>
    ''' Escapes the characters that XML text and attribute values cannot hold as they are.
    ''' </summary>
    Private Shared Function XmlEscape(Data As String) As String
        ' The ampersand is replaced first so that entities made by the later replacements are not
        ' escaped twice: "<" becomes "&lt;", not "&amp;lt;".
        Return Data.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(Chr(34), "&quot;")
    End Function

    Private Shared Function BuildCastData(casttable As DataTable) As String

        Dim xml As StringBuilder
        Dim RoleString As String
        Dim Credit As String
        Const cEp As String = "<Divider Caption=""{0}"" Type=""Episode""/>"

        Dim CastData As String = String.Empty

        Try

            xml = New StringBuilder()

            xml.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            xml.AppendLine("<CastInformation>")
            xml.AppendLine($"<Title>{XmlEscape(m_Title)}</Title>")
            xml.AppendLine("<Actors>")

            ' Rows with an empty Fname that are not dividers write nothing.
            For Each Row As DataRow In casttable.Rows

                If Row("Fname") = "EPISODE" Then
                    xml.AppendLine(String.Format(cEp, XmlEscape(Row("Mname").ToString())))
                ElseIf Row("Fname").ToString() <> String.Empty Then

                    Credit = Row("Role").ToString()
                    ' Only the marker text is removed, and surrounding spaces stay: "Guard
                    ' (uncredited)" becomes "Guard ". The Uncredited attribute carries the flag
                    ' from its own column, lowercased, so "True" becomes "true".
                    RoleString = Credit.Replace("(uncredited)", "")

                    xml.Append("<Actor ")
                    xml.Append(AppendData("FirstName", Row("Fname").ToString()))
                    xml.Append(AppendData("MiddleName", Row("Mname").ToString()))
                    xml.Append(AppendData("LastName", Row("Lname").ToString()))
                    xml.Append(AppendData("BirthYear", Row("BirthYear").ToString()))
                    xml.Append(AppendData("Role", RoleString))
                    xml.Append(AppendData("CreditedAs", Row("CredAs").ToString()))
                    ' Voice and Puppeteer are written as False for every actor.
                    xml.Append(AppendData("Voice", "False"))
                    xml.Append(AppendData("Uncredited", Row("Uncredited").ToString.ToLower))
                    xml.Append(AppendData("Puppeteer", "False"))
                    xml.AppendLine("/>")

                End If

            Next Row

            xml.AppendLine("</Actors>")
            xml.AppendLine("</CastInformation>")

            CastData = xml.ToString()

        Catch ex As Exception
            ' On failure the cast builder returns an empty string, not the part of the document
            ' built so far.
            clsError.ShowError(ex)
        End Try

        Return CastData

    End Function

    Private Shared Function BuildCrewData(crewtable As DataTable) As String

        Dim xml As New StringBuilder
        Dim CrewCredit As String
        Const cEp As String = "<Divider Caption=""{0}"" Type=""Episode""/>"
        Dim credit As String
        Dim Filter As String
        Dim count As Integer

        Try

            xml.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
            xml.AppendLine("<CrewInformation>")
            xml.AppendLine($"<Title>{XmlEscape(m_Title)}</Title>")
            xml.AppendLine("<Credits>")

            For Each Row As DataRow In crewtable.Rows

                If Row("Fname") = "EPISODE" Then
                    xml.AppendLine(String.Format(cEp, XmlEscape(Row("Mname").ToString())))
                ElseIf Not IsDBNull(Row("Role")) Then

                    credit = CStr(Row.Item("Role"))

                    ' Apostrophes are doubled because the credit goes inside a single-quoted
                    ' DataTable.Select filter: Director's Assistant becomes Job = 'Director''s
                    ' Assistant'. The acute accent below is also turned into a doubled apostrophe,
                    ' so it matches the same map row that an apostrophe would.
                    If credit.Contains("'") Then
                        credit = credit.Replace("'", "''")
                    End If

                    If credit.Contains("´") Then
                        credit = credit.Replace("´", "''")
                    End If

                    Filter = String.Format("Job = '{0}'", credit)
                    count = g_MapDataTable.Select(Filter).Count

                    ' A role with zero or several map matches produces no Credit element.
                    If count = 1 Then
                        xml.Append("<Credit ")
                        xml.Append(AppendData("FirstName", Row("Fname").ToString()))
                        xml.Append(AppendData("MiddleName", Row("Mname").ToString()))
                        xml.Append(AppendData("LastName", Row("Lname").ToString()))
                        xml.Append(AppendData("BirthYear", Row("BirthYear").ToString()))

                        ' The already escaped credit is passed on, so FormatCrewCredit builds the
                        ' same filter and finds the same single row.
                        CrewCredit = FormatCrewCredit(Row("Department").ToString(), credit)
                        xml.Append(CrewCredit)
                        xml.Append(AppendData("CreditedAs", Row("CredAs").ToString()))
                        xml.AppendLine("/>")
                    End If

                End If

            Next Row

            xml.AppendLine("</Credits>")
            xml.AppendLine("</CrewInformation>")

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        ' The return sits outside the Try, so after an exception the crew builder returns the
        ' partial XML built so far.
        Return xml.ToString()

    End Function

    ''' <summary>
    ''' Builds the CreditType and CreditSubtype attributes, with a trailing space, from the single
    ''' map row whose Job equals the already escaped Job. If that row is not unique or is missing,
    ''' both values are empty: CreditType="" CreditSubtype="".
    ''' </summary>
    Private Shared Function FormatCrewCredit(Department As String, Job As String) As String

        Dim Credit As String = String.Empty

        Try
            Dim Rows As DataRow()
            Dim Filter As String = String.Format("Job = '{0}'", Job)

            Rows = g_MapDataTable.Select(Filter)

            Dim CreditType As String = String.Empty
            Dim JobType As String = String.Empty

            If Rows.Count = 1 Then
                CreditType = CStr(Rows(0)("CreditType"))
                JobType = CStr(Rows(0)("CreditSubType"))
            End If

            Credit = String.Format("CreditType=""{0}"" CreditSubtype=""{1}"" ", CreditType, JobType)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return Credit

    End Function

End Class
