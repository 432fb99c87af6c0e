Imports MySqlConnector

Namespace clsTAXMF
    ''' <summary>
    ''' 税マスター (TAXMF): RITU1 は ZDATE より前の税率、RITU2 は ZDATE からの税率
    ''' </summary>
    Public Class mclsTAXMF
        Structure TAXMF_Data
            Dim mintKAISYA As Integer
            Dim mintCD As Integer
            Dim mintHASU As Integer         '端数
            Dim mdecRITU1 As Decimal
            Dim mdecRITU2 As Decimal
            Dim mintZDATE As Integer        '税率変更日
        End Structure

        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtTAXMF() As TAXMF_Data
        Public mDBTable As DataTable

        Public Sub sub税_Clear_All()
            ' Leaves one default element for the caller to set KAISYA and CD before fnc税_get.
            ReDim mudtTAXMF(0)
        End Sub

        '会社・コードで読込み、要素 0 に設定する
        Public Function fnc税_get() As Boolean
            ' All columns are selected, but only HASU, RITU1, RITU2 and ZDATE of the first row are
            ' copied; the key stays as set.
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT * FROM TAXMF WHERE KAISYA = @p0 AND CD = @p1", mudtTAXMF(0).mintKAISYA, mudtTAXMF(0).mintCD)
            If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
                Return False
            End If
            With dtb.Rows(0)
                mudtTAXMF(0).mintHASU = .Item("HASU")
                mudtTAXMF(0).mdecRITU1 = .Item("RITU1")
                mudtTAXMF(0).mdecRITU2 = .Item("RITU2")
                mudtTAXMF(0).mintZDATE = .Item("ZDATE")
            End With
            Return True
        End Function

        '指定の SELECT の結果を mDBTable に取得する。1 件以上で True
        Public Function fncSQL_DataTable_EXEC(ByVal strSQL As String) As Boolean
            ' strSQL runs as given, with no parameters. mDBTable is replaced on every call: it is
            ' Nothing after an error but an empty table when no row matched. Both give False, so
            ' check it for Nothing before use.
            mDBTable = mobjcommDB.pfcSelect(mcnnMate, strSQL)
            Return mDBTable IsNot Nothing AndAlso mDBTable.Rows.Count > 0
        End Function
    End Class
End Namespace
