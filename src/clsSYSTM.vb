Imports MySqlConnector

Namespace clsSYSTM
    ''' <summary>
    ''' システムマスター (SYSTM)
    ''' </summary>
    Public Class mclsSYSTM
        Structure SYSTM_Data
            Dim mintKAISYA As Integer
            Dim mstrJANALDIR As String      'ジャーナル保存ディレクトリー
        End Structure

        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtSYSTM() As SYSTM_Data

        Public Sub subシステム_Clear_All()
            ' Leaves one default element for the caller to set KAISYA before fncシステム_get.
            ReDim mudtSYSTM(0)
        End Sub

        '会社で読込み、要素 0 に設定する
        Public Function fncシステム_get() As Boolean
            ' Reads the key from element 0; no row or an error returns False and leaves JANALDIR
            ' unchanged.
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT KAISYA, JANALDIR FROM SYSTM WHERE KAISYA = @p0", mudtSYSTM(0).mintKAISYA)
            If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
                Return False
            End If
            ' ToString yields a String from the column value; the selected KAISYA is not copied
            ' back.
            mudtSYSTM(0).mstrJANALDIR = dtb.Rows(0)("JANALDIR").ToString
            Return True
        End Function
    End Class
End Namespace
