Imports MySqlConnector

Namespace clsSNAME
    ''' <summary>
    ''' その他名称マスター (SNAME)
    ''' </summary>
    Public Class mclsSNAME
        Structure SNAME_Data
            Dim mintKAISYA As Integer
            Dim mintMAIN As Integer
            Dim mlngSUB As Long
            Dim mdecVALUE1 As Decimal
        End Structure

        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtSNAME() As SNAME_Data
        '複数取得の範囲
        Public mintKaisya As Integer
        ''' <summary>
        ''' Both BETWEEN bounds are inclusive: From 1 and To 3 selects MAIN 1, 2 and 3, and a From
        ''' greater than its To matches no row.
        ''' </summary>
        Public mintFromMain As Integer
        Public mintToMain As Integer
        Public mlngFromSub As Long
        Public mlngToSub As Long

        Public Sub subその他名_Clear_All()
            ' Leaves one element with default values, ready for the caller to set the key that
            ' fncその他名_get reads.
            ReDim mudtSNAME(0)
        End Sub

        '会社・MAIN・SUB で読込み、要素 0 に設定する
        Public Function fncその他名_get() As Boolean
            ' The key comes from element 0, which subその他名_Clear_All or the caller must have
            ' allocated.
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT VALUE1 FROM SNAME WHERE KAISYA = @p0 AND MAIN = @p1 AND SUB = @p2",
                                                         mudtSNAME(0).mintKAISYA, mudtSNAME(0).mintMAIN, mudtSNAME(0).mlngSUB)
            If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
                Return False
            End If
            ' Only VALUE1 of the first row is copied; the key fields stay as set.
            mudtSNAME(0).mdecVALUE1 = dtb.Rows(0)("VALUE1")
            Return True
        End Function

        '範囲内の全行を MAIN, SUB 順に mudtSNAME に設定する。1 件以上で True
        Public Function fncその他名複数_get() As Boolean
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT KAISYA, MAIN, SUB, VALUE1 FROM SNAME WHERE KAISYA = @p0" &
                                                         " AND MAIN BETWEEN @p1 AND @p2 AND SUB BETWEEN @p3 AND @p4 ORDER BY MAIN, SUB",
                                                         mintKaisya, mintFromMain, mintToMain, mlngFromSub, mlngToSub)
            ' On no rows or an error, the array is left exactly as before.
            If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
                Return False
            End If
            ' ReDim without Preserve drops the old contents and sizes the array to the row count:
            ' 3 rows give indices 0 to 2.
            ReDim mudtSNAME(dtb.Rows.Count - 1)
            For intCnt As Integer = 0 To dtb.Rows.Count - 1
                With dtb.Rows(intCnt)
                    mudtSNAME(intCnt).mintKAISYA = .Item("KAISYA")
                    mudtSNAME(intCnt).mintMAIN = .Item("MAIN")
                    mudtSNAME(intCnt).mlngSUB = .Item("SUB")
                    mudtSNAME(intCnt).mdecVALUE1 = .Item("VALUE1")
                End With
            Next
            Return True
        End Function
    End Class
End Namespace
