Imports MySqlConnector

Namespace clsBUMON
    ''' <summary>
    ''' 部門マスター (BUMON): TAXNO_D は部門の原価の税コード
    ''' </summary>
    Public Class mclsBUMON
        Structure BUMON_Data
            Dim mintKAISYA As Integer
            Dim mintCD As Integer
            Dim mintTAXNO_D As Integer
        End Structure

        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtBUMON() As BUMON_Data

        '会社・コードで読込み、要素 0 に設定する
        Public Function fnc部門_get() As Boolean
            ' The key comes from element 0, so the caller must allocate mudtBUMON and set its
            ' KAISYA and CD first; a missing row and a query error both return False.
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT TAXNO_D FROM BUMON WHERE KAISYA = @p0 AND CD = @p1", mudtBUMON(0).mintKAISYA, mudtBUMON(0).mintCD)
            If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
                Return False
            End If
            ' Only the first row's TAXNO_D is copied; the key fields keep what the caller set.
            mudtBUMON(0).mintTAXNO_D = dtb.Rows(0)("TAXNO_D")
            Return True
        End Function
    End Class
End Namespace
