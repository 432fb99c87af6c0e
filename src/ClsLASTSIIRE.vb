Imports MySqlConnector

Namespace ClsLASTSIIRE
    ''' <summary>
    ''' 最終仕入マスター (LASTSIIRE): 店舗・商品ごとの最終仕入
    ''' </summary>
    Public Class mclsLastSiire
        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mintKAISYA As Integer
        Public mintTENPO As Integer
        Public mlngJAN As Long
        Public mintLDATE As Integer
        Public mintSIIRE As Integer
        Public mdecDKIN As Decimal
        Public mdecDKINS As Decimal
        Public mdecUKIN As Decimal
        Public mdecUKINS As Decimal
        Public mintTNMTNO As Integer
        Public mstrPGMID As String

        '会社・店舗・JAN の行を更新し、無ければ追加する
        Public Function Fnc最終仕入書込み() As Boolean
            Dim intRet As Integer
            ' The update is tried first. Its SET list uses @p3 to @p10 and its WHERE uses @p0 to
            ' @p2. pfcCommand numbers the arguments by position, so they must stay in this order:
            ' key first, then the values in the INSERT's column order.
            intRet = mobjcommDB.pfcExecute(mcnnMate, "UPDATE LASTSIIRE SET LDATE = @p3, SIIRE = @p4, DKIN = @p5, DKINS = @p6, UKIN = @p7, UKINS = @p8," &
                                           " TNMTNO = @p9, PGMID = @p10 WHERE KAISYA = @p0 AND TENPO = @p1 AND JAN = @p2",
                                           mintKAISYA, mintTENPO, mlngJAN, mintLDATE, mintSIIRE, mdecDKIN, mdecDKINS, mdecUKIN, mdecUKINS, mintTNMTNO, mstrPGMID)
            ' Only a count of 0 leads to the insert; a failed update returns -1 and skips it.
            If intRet = 0 Then
                intRet = mobjcommDB.pfcExecute(mcnnMate, "INSERT INTO LASTSIIRE (KAISYA, TENPO, JAN, LDATE, SIIRE, DKIN, DKINS, UKIN, UKINS, TNMTNO, PGMID)" &
                                               " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                                               mintKAISYA, mintTENPO, mlngJAN, mintLDATE, mintSIIRE, mdecDKIN, mdecDKINS, mdecUKIN, mdecUKINS, mintTNMTNO, mstrPGMID)
            End If
            ' A -1 from either statement gives False, as does an insert that touched no row.
            Return intRet > 0
        End Function
    End Class
End Namespace
