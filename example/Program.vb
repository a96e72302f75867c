' 呼出元の例：引数「店舗:JAN」をMT0223で棚管に登録し、登録件数を表示する
Module Program

    Sub Main(ByVal args() As String)
        Dim dtbTable As New DataTable
        dtbTable.Columns.Add("TENPO", GetType(Integer))
        dtbTable.Columns.Add("SYOHN", GetType(Long))
        For Each strArg As String In args
            ' Each argument such as 1:4901234567890 splits at the colon into store and JAN, which
            ' the table converts to Integer and Long.
            dtbTable.Rows.Add(strArg.Split(":"c))
        Next

        Dim objTANAKAN As New clsTANAKAN_SUB.mclsTANAKAN_SUB
        objTANAKAN.mintKAISYA = 1
        objTANAKAN.mintTENPO = 1
        objTANAKAN.mintTNMTNO = 1
        objTANAKAN.FncTANAKAN_SET_MT0223_Go(dtbTable)

        ' A fresh instance with the same key counts what the registration left, and mintCount
        ' holds the result.
        Dim objCount As New clsTANAKAN_SUB.mclsTANAKAN_SUB
        objCount.mintKAISYA = 1
        objCount.mintTENPO = 1
        objCount.mintTNMTNO = 1
        objCount.FncTANAKAN_SUB_Count()
        Console.WriteLine(objCount.mintCount)
    End Sub

End Module
