' Stand-in for the DSWS data web service: its accounts, categories and series, read from the plain
' text files in data/.
Imports System.Text.RegularExpressions

Public Class Store

    Public ReadOnly Accounts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Categories As New SortedDictionary(Of Integer, String)
    Public ReadOnly Series As New List(Of Series)

    ''' <summary>
    ''' accounts.txt: "user password" lines. categories.txt: "code name" lines. series.txt: blocks
    ''' separated by blank lines, each with "FIELD: value" lines (CODE and CATEGORY among them) and
    ''' "yyyy-MM-dd value" observation lines.
    ''' </summary>
    Public Sub New(folder As String)
        For Each line As String In DataLines(Path.Combine(folder, "accounts.txt"))
            Dim parts As String() = line.Split(" "c)
            Accounts(parts(0)) = parts(1)
        Next
        For Each line As String In DataLines(Path.Combine(folder, "categories.txt"))
            Dim space As Integer = line.IndexOf(" "c)
            Categories(CInt(line.Substring(0, space))) = line.Substring(space + 1)
        Next
        Dim current As Series = Nothing
        For Each line As String In File.ReadAllLines(Path.Combine(folder, "series.txt")).Concat({""})
            line = line.Trim()
            If line.StartsWith("#") Then Continue For
            If line = "" Then
                If current IsNot Nothing Then Series.Add(current)
                current = Nothing
                Continue For
            End If
            If current Is Nothing Then current = New Series()
            Dim observation As Match = Regex.Match(line, "^(\d{4}-\d\d-\d\d)\s+(.*)$")
            If observation.Success Then
                current.Dates.Add(Date.ParseExact(observation.Groups(1).Value, "yyyy-MM-dd", CultureInfo.InvariantCulture))
                current.Values.Add(observation.Groups(2).Value)
            Else
                Dim colon As Integer = line.IndexOf(":"c)
                current.Fields(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            End If
        Next
    End Sub

    Public Function Find(code As String) As Series
        Return Series.Find(Function(s) s.Code = code)
    End Function

    Private Shared Function DataLines(file As String) As IEnumerable(Of String)
        Return IO.File.ReadAllLines(file).Select(Function(l) l.Trim()).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
    End Function

End Class

Public Class Series

    Public ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Dates As New List(Of Date)
    Public ReadOnly Values As New List(Of String)

    Public ReadOnly Property Code As String
        Get
            Return Fields("CODE")
        End Get
    End Property

    Public ReadOnly Property Category As Integer
        Get
            Return CInt(Fields("CATEGORY"))
        End Get
    End Property

    ''' <summary>A series with any value that is not a number holds text.</summary>
    Public ReadOnly Property IsText As Boolean
        Get
            Return Values.Exists(Function(v) Not Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing))
        End Get
    End Property

    ''' <summary>A stored field; BDATE and TIME default to the first and last observation; else NA.</summary>
    Public Function Field(name As String) As String
        If Fields.ContainsKey(name) Then Return Fields(name)
        If name = "BDATE" AndAlso Dates.Count > 0 Then Return Dates.First().ToString("yyyy-MM-dd")
        If name = "TIME" AndAlso Dates.Count > 0 Then Return Dates.Last().ToString("yyyy-MM-dd")
        Return "NA"
    End Function

    ''' <summary>The last observation on or before the day, Nothing where there is none yet.</summary>
    Public Function ValueOn(day As Date) As String
        Dim index As Integer = Dates.FindLastIndex(Function(d) d <= day)
        Return If(index < 0, Nothing, Values(index))
    End Function

End Class
