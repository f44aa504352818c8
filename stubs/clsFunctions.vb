' Stand-in for the maker's RALNETEC.DataAccess.clsFunctions: SQL literals, list helpers, the
' hierarchy lookup over the <table>OPT closure rows and the error log.
Imports System.Data
Imports System.Globalization
Imports System.IO

Namespace RALNETEC.DataAccess
    Public Class clsFunctions

        ''' <summary>
        ''' The value as an SQL literal: 'text' with its quotes doubled, a date as 'yyyy-MM-dd HH:mm:ss',
        ''' Nothing as ''. PostgreSQL's text is unicode either way, so pbUnicode changes nothing.
        ''' </summary>
        Public Shared Function GetQuote(ByVal pValue As Object, Optional ByVal pbUnicode As Boolean = True) As String
            If TypeOf pValue Is Date Then Return "'" & CDate(pValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return "''"
            Return "'" & getQuotedText(Convert.ToString(pValue, CultureInfo.InvariantCulture)) & "'"
        End Function

        ''' <summary>"a,b" becomes 'a','b' for an IN list.</summary>
        Public Shared Function GetQuoteForIn(ByVal psList As String) As String
            Dim lsItems() As String = Split(psList, ",")
            For i As Integer = 0 To lsItems.Length - 1
                lsItems(i) = GetQuote(lsItems(i))
            Next
            Return String.Join(",", lsItems)
        End Function

        ''' <summary>The text with its single quotes doubled, to stand inside a literal.</summary>
        Public Shared Function getQuotedText(ByVal psText As String) As String
            Return Replace(psText, "'", "''")
        End Function

        ''' <summary>The part left ("L") or right ("R") of the first separator: "12$Pune" gives 12 and Pune.</summary>
        Public Shared Function GetSplit(ByVal psText As String, ByVal psSide As String, Optional ByVal psSeparator As String = "$") As String
            Dim liAt As Integer = InStr(psText, psSeparator)
            If liAt = 0 Then Return IIf(UCase(psSide) = "L", psText, "")
            Return IIf(UCase(psSide) = "L", Left(psText, liAt - 1), Mid(psText, liAt + Len(psSeparator)))
        End Function

        ''' <summary>The values of a column of the rows that match, as a comma list (the GetList procedure).</summary>
        Public Shared Function GetList(ByVal psColumn As String, ByVal psTable As String, ByVal psWhere As String) As String
            Return CStr(clsDataAccessFunctions.Execute("SELECT * FROM GetList(@p0, @p1, @p2)", "DataSource", psColumn, psTable, psWhere))
        End Function

        ''' <summary>
        ''' The IDs related to psIds in the table's closure rows, as a comma list: for GetParent the items
        ''' whose rows have one of psIds as ParentID (those under them), for GetChild the ParentIDs of their
        ''' rows (those above them), or both; only those at a level when piLevel is above 0, and psIds
        ''' themselves when pbIncludeMe is set.
        ''' </summary>
        Public Shared Function GetRelative(ByVal psTable As String, ByVal psIds As String, ByVal penType As clsEnums.TypeofHierarchy, ByVal piLevel As Integer, Optional ByVal pbIncludeMe As Boolean = True) As String
            Dim laIds() As Integer = Array.ConvertAll(Split(psIds, ","), Function(s) Integer.Parse(s.Trim(), CultureInfo.InvariantCulture))
            Dim lsOpt As String = psTable & "OPT"
            Dim lsSql As String = ""
            If penType <> clsEnums.TypeofHierarchy.GetParent Then
                lsSql = "SELECT ParentID AS ID FROM " & lsOpt & " WHERE ID = ANY(@p0) AND ID <> ParentID AND (@p1 <= 0 OR OptLevel = @p1)"
            End If
            If penType <> clsEnums.TypeofHierarchy.GetChild Then
                lsSql &= IIf(lsSql = "", "", " UNION ") & "SELECT ID FROM " & lsOpt & " WHERE ParentID = ANY(@p0) AND ID <> ParentID" & _
                         " AND (@p1 <= 0 OR ID IN (SELECT ID FROM " & lsOpt & " WHERE ID = ParentID AND OptLevel = @p1))"
            End If
            If pbIncludeMe Then lsSql &= " UNION SELECT unnest(@p0)"
            Dim lsList As New List(Of String)
            For Each lRow As DataRow In clsDataAccessFunctions.Query("SELECT ID FROM (" & lsSql & ") X ORDER BY ID", "DataSource", laIds, piLevel).Rows
                lsList.Add(CStr(lRow(0)))
            Next
            Return String.Join(",", lsList)
        End Function

        ''' <summary>Appends one line to ErrorLog.txt beside the library.</summary>
        Public Shared Sub ErrorLog(ByVal pdtDate As Date, ByVal psModule As String, ByVal psClass As String, ByVal psMethod As String, ByVal psMessage As String)
            File.AppendAllText(Path.Combine(AppContext.BaseDirectory, "ErrorLog.txt"), _
                String.Join(vbTab, pdtDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), psModule, psClass, psMethod, psMessage) & vbLf)
        End Sub
    End Class
End Namespace
