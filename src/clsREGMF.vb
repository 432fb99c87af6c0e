Imports MySqlConnector

Namespace clsREGMF
    ''' <summary>
    ''' POS端末マスター (REGMF)
    ''' </summary>
    Public Class mclsREGMF
        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mDBTable As DataTable

        '指定の SELECT の結果を mDBTable に取得する。1 件以上で True
        Public Function fncSQL_DataTable_EXEC(ByVal strSQL As String) As Boolean
            mDBTable = mobjcommDB.pfcSelect(mcnnMate, strSQL)
            Return mDBTable IsNot Nothing AndAlso mDBTable.Rows.Count > 0
        End Function
    End Class
End Namespace
