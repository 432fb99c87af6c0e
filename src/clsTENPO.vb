Imports MySqlConnector

Namespace clsTENPO
    ''' <summary>
    ''' 店舗マスター (TENPO)
    ''' </summary>
    Public Class mclsTENPO
        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mintKAISYA As Integer

        '渡された表 (CD, NM, CDNM) を会社の全店舗で CD 順に作り直す
        Public Function fncSQL_DataTable_DataGridIndex_Get(ByVal dtbTenpo As DataTable) As Boolean
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT CD, NM FROM TENPO WHERE KAISYA = @p0 ORDER BY CD", mintKAISYA)
            ' The table is cleared before the result is checked, so after a query error the
            ' caller's table is left empty.
            dtbTenpo.Rows.Clear()
            If dtb Is Nothing Then
                Return False
            End If
            For Each rowDB As DataRow In dtb.Rows
                ' Rows.Add fills columns by position, so dtbTenpo must have CD, NM and the
                ' combined text in that order: CD 5 and NM C give "5 C".
                dtbTenpo.Rows.Add(rowDB("CD"), rowDB("NM"), rowDB("CD").ToString & " " & rowDB("NM").ToString)
            Next
            Return dtbTenpo.Rows.Count > 0
        End Function
    End Class
End Namespace
