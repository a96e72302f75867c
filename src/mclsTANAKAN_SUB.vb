Option Strict Off
Option Explicit On

Imports clsCommDB.mclsCommDB
Imports System.Data.OracleClient

Public Class mclsTANAKAN_SUB

    ''' <summary>
    ''' Holds the open connection; sub接続開始 replaces it with mobjcommDB.mcnnMate, so every command in
    ''' this class runs on the connection that mobjcommDB opened.
    ''' </summary>
    Private mcnnMate As New OracleConnection
    Private mtrnOracle As OracleTransaction
    ''' <summary>
    ''' Helper that opens and closes the database; sub接続終了 replaces it with a new instance after
    ''' each run, so each run starts from a fresh object.
    ''' </summary>
    Private mobjcommDB As New clsCommDB.mclsCommDB

    ''' <summary>
    ''' mintKAISYA, mintTENPO and mintTNMTNO together form the key that scopes TANAKAN rows: delete,
    ''' count, read-back and every insert use these three values, so set them before calling any
    ''' public method.
    ''' </summary>
    Public mintKAISYA As Integer
    Public mintTENPO As Integer
    Public mintTNMTNO As Integer
    ''' <summary>
    ''' mintTTENPO, mintTBUMON and mlngTJAN are overwritten for each source row just before its
    ''' INSERT is built, so after a run they hold the values of the last row processed.
    ''' </summary>
    Public mintTTENPO As Integer
    Public mintTBUMON As Integer
    Public mlngTJAN As Long
    Public mintTYOU As Integer
    Public mintTANA As Integer

    ''' <summary>
    ''' Inclusive BETWEEN bounds for store, supplier and maker, used only by FncTANAKAN_SET_MT0221.
    ''' </summary>
    Public mintTenpo_S, mintTenpo_E, mintSiire_S As Integer
    Public mintSiire_E, mintMaker_S, mintMaker_E As Integer
    ''' <summary>
    ''' mintDate is compared with HATDATE in FncTANAKAN_SET_MT0221; mintCount is reset to 0 by most
    ''' entry points and receives the row count in FncTANAKAN_SUB_Count.
    ''' </summary>
    Public mintDate, mintCount As Integer

    ''' <summary>
    ''' Command and reader are shared by all methods, so only one reader may be open at a time; read
    ''' methods close drdMate before returning.
    ''' </summary>
    Private mcmdMate As New OracleCommand
    Private drdMate As OracleDataReader
    ''' <summary>
    ''' Shared SQL buffer: each builder writes it and fncsql_write_Exec executes whatever it holds,
    ''' so a builder must finish the text before calling it.
    ''' </summary>
    Private mstrSQL As String
    Private mstrPGMID As String = "clsTANAKAN_SUB"

    ''' <summary>
    ''' データをテーブルに登録する関数
    ''' </summary>
    ''' <param name="dtbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FncTANAKAN_SET_MT0211_Go(ByRef dtbTable As DataTable) As Boolean
        ' Runs delete, set-based insert, commit, then reads the key's rows back into dtbTable;
        ' returns True only if all four steps succeed.
        FncTANAKAN_SET_MT0211_Go = False
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_SET_MT0221() = True Then
                ' Committed before the read-back, which runs on the same connection without a
                ' transaction, so dtbTable reflects the stored rows.
                Call mtrnOracle.Commit()
                ' If the read-back fails, the rows stay committed but the function still returns
                ' False.
                If FncTANAKAN_SUB_Table_Get(dtbTable) = True Then
                    FncTANAKAN_SET_MT0211_Go = True
                End If
            End If
        End If
        Call sub接続終了()
    End Function
    ''' <summary>
    ''' Fills TANAKAN in one INSERT ... SELECT, with no per-row loop; TYOU is always 1 and TANA
    ''' always 0, and TJAN takes the product's CD.
    ''' </summary>
    Public Function FncTANAKAN_SET_MT0221() As Boolean
        mstrSQL = " INSERT INTO TANAKAN "
        mstrSQL &= "          ( KAISYA ,"
        mstrSQL &= "            TENPO  ,"
        mstrSQL &= "            TNMTNO ,"
        mstrSQL &= "            TTENPO ,"
        mstrSQL &= "            TBUMON ,"
        mstrSQL &= "            TJAN   ,"
        mstrSQL &= "            TYOU   ,"
        mstrSQL &= "            TANA   )"
        mstrSQL &= " SELECT     " & mintKAISYA & ","
        mstrSQL &= "            " & mintTENPO & ","
        mstrSQL &= "            " & mintTNMTNO & ","
        mstrSQL &= "            NVL(A.TENPO, 0)  ,"
        mstrSQL &= "            NVL(A.BUMON, 0)  ,"
        mstrSQL &= "            NVL(A.CD, 0)  ,"
        mstrSQL &= "            1,"
        mstrSQL &= "            0"
        mstrSQL &= " FROM  SYOHN A "
        ' Subquery Z lists store/code pairs from SYOHN_H for the company with HATEN > 0 within the
        ' store range; the outer WHERE joins SYOHN rows to these pairs on TENPO and CD.
        mstrSQL &= "       , ( SELECT NVL(Y.TENPO ,0 ) AS ZTENPO , NVL(Y.CD  ,0) AS ZCD "
        mstrSQL &= "             FROM SYOHN_H Y "
        mstrSQL &= "            WHERE Y.KAISYA = " & mintKAISYA
        mstrSQL &= "              AND Y.HATEN > 0 "
        ' HATDATE 0 passes whatever mintDate is; otherwise it must be later. Example: mintDate =
        ' 100 keeps HATDATE 0 or 150 and drops 100 or 50.
        mstrSQL &= "              AND ( Y.HATDATE = 0 OR Y.HATDATE > " & mintDate & " ) "
        mstrSQL &= "              AND Y.TENPO BETWEEN " & mintTenpo_S & " AND " & mintTenpo_E
        mstrSQL &= "         ) Z "
        mstrSQL &= " WHERE A.KAISYA = " & mintKAISYA
        mstrSQL &= "   AND A.TENPO  = ZTENPO "
        mstrSQL &= "   AND A.CD     = ZCD "
        ' BETWEEN includes both ends: with mintSiire_S = 1 and mintSiire_E = 3, suppliers 1, 2 and
        ' 3 all match.
        mstrSQL &= "   AND A.SIIRE BETWEEN " & mintSiire_S & " AND " & mintSiire_E
        mstrSQL &= "   AND A.MAKER BETWEEN " & mintMaker_S & " AND " & mintMaker_E
        Return fncsql_write_Exec()
    End Function
    ''' <summary>
    ''' Starts as True and is set False on a failed delete or insert; in those cases
    ''' fncsql_write_Exec has already rolled back, so nothing is committed.
    ''' </summary>
    Public Function FncTANAKAN_SET_MT0223_Go(ByRef dtbTable As DataTable) As Boolean
        FncTANAKAN_SET_MT0223_Go = True
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_MT0223_Sub(dtbTable) = True Then
                Call mtrnOracle.Commit()
            Else
                FncTANAKAN_SET_MT0223_Go = False
            End If
        Else
            FncTANAKAN_SET_MT0223_Go = False
        End If
        Call sub接続終了()
    End Function
    ''' <summary>
    ''' Inserts one row per DataTable row, reading TENPO and SYOHN, which must hold numeric values
    ''' convertible to Integer and Long; stops at the first failed insert.
    ''' </summary>
    Public Function FncTANAKAN_MT0223_Sub(ByVal dtbTable As DataTable) As Boolean
        FncTANAKAN_MT0223_Sub = True
        Dim intCount As Integer = 0

        ' An empty table skips the loop and returns True, so the caller commits only the delete
        ' and the key's rows are simply cleared.
        For intCount = 0 To dtbTable.Rows.Count - 1
            Dim drwTable As DataRow = dtbTable.Rows(intCount)
            mintTTENPO = drwTable("TENPO")
            mlngTJAN = drwTable("SYOHN")

            ' Rows with TENPO of 99999 or more are skipped: TENPO 12 is inserted, TENPO 99999 is
            ' not.
            If mintTTENPO < 99999 Then
                mstrSQL = ""
                mstrSQL &= " INSERT INTO  TANAKAN  ( "
                mstrSQL &= " KAISYA ,TENPO , TNMTNO ,TTENPO ,TBUMON ,TJAN ,TYOU , TANA ) VALUES ( "
                mstrSQL &= "  " & mintKAISYA
                mstrSQL &= " ," & mintTENPO
                mstrSQL &= " ," & mintTNMTNO
                mstrSQL &= " ," & mintTTENPO
                mstrSQL &= " ,0"
                mstrSQL &= " ," & mlngTJAN
                mstrSQL &= " ,1"
                mstrSQL &= " ,0"
                mstrSQL &= " ) "

                If fncsql_write_Exec() = False Then
                    FncTANAKAN_MT0223_Sub = False
                    Exit For
                End If

            End If

        Next
    End Function

    ''' <summary>
    ''' 出品誌への期間指定で取って来たデータをテーブルに登録する関数
    ''' </summary>
    ''' <param name="dtbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FncTANAKAN_SET_MT0714_Go(ByRef dtbTable As DataTable) As Boolean
        ' Same delete/insert/commit pattern as FncTANAKAN_SET_MT0223_Go; only the inserted TANA
        ' value differs.
        FncTANAKAN_SET_MT0714_Go = True
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_MT0714_Sub(dtbTable) = True Then
                Call mtrnOracle.Commit()
            Else
                FncTANAKAN_SET_MT0714_Go = False
            End If
        Else
            FncTANAKAN_SET_MT0714_Go = False
        End If
        Call sub接続終了()
    End Function
    Public Function FncTANAKAN_MT0714_Sub(ByVal dtbTable As DataTable) As Boolean
        FncTANAKAN_MT0714_Sub = True
        Dim intCount As Integer = 0

        '金額を投げるパターンだけど、必要なのはコードのみなので金額は0としている
        For intCount = 0 To dtbTable.Rows.Count - 1
            Dim drwTable As DataRow = dtbTable.Rows(intCount)
            mintTTENPO = drwTable("TENPO")
            mlngTJAN = drwTable("SYOHN")
            '集計テープへ登録

            If mintTTENPO < 99999 Then
                mstrSQL = ""
                mstrSQL &= " INSERT INTO  TANAKAN  ( "
                mstrSQL &= " KAISYA ,TENPO , TNMTNO ,TTENPO ,TBUMON ,TJAN ,TYOU , TANA ) VALUES ( "
                mstrSQL &= "  " & mintKAISYA
                mstrSQL &= " ," & mintTENPO
                mstrSQL &= " ," & mintTNMTNO
                mstrSQL &= " ," & mintTTENPO
                mstrSQL &= " ,0"
                mstrSQL &= " ," & mlngTJAN
                mstrSQL &= " ,1"
                ' TANA is 1 here, while the other row-by-row inserters write 0; this is the only
                ' difference from FncTANAKAN_MT0223_Sub.
                mstrSQL &= " ,1"
                mstrSQL &= " ) "

                If fncsql_write_Exec() = False Then
                    FncTANAKAN_MT0714_Sub = False
                    Exit For
                End If

            End If

        Next
    End Function

    ''' <summary>
    ''' 客注をテーブルに登録する関数
    ''' </summary>
    ''' <param name="dtbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncTANAKAN_MT1251_SET(ByVal dtbTable As DataTable) As Boolean
        ' Returns True only when both the delete and every insert succeed and the commit has been
        ' issued.
        fncTANAKAN_MT1251_SET = False
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_MT1251_Sub(dtbTable) = True Then
                Call mtrnOracle.Commit()
                fncTANAKAN_MT1251_SET = True
            End If
        End If
        Call sub接続終了()
    End Function
    Public Function FncTANAKAN_MT1251_Sub(ByVal dtbTable As DataTable) As Boolean
        FncTANAKAN_MT1251_Sub = True

        Dim intCount As Integer = 0

        ' Unlike the MT0223 and MT0714 loops, every row is inserted with no TENPO filter,
        ' including 99999.
        For intCount = 0 To dtbTable.Rows.Count - 1
            Dim drwTable As DataRow = dtbTable.Rows(intCount)
            mintTTENPO = drwTable("TENPO")
            mlngTJAN = drwTable("SYOHN")
            'データの登録
            mstrSQL = ""
            mstrSQL &= " INSERT INTO  TANAKAN  ( "
            mstrSQL &= " KAISYA ,TENPO , TNMTNO ,TTENPO ,TBUMON ,TJAN ,TYOU , TANA ) VALUES ( "
            mstrSQL &= "  " & mintKAISYA
            mstrSQL &= " ," & mintTENPO
            mstrSQL &= " ," & mintTNMTNO
            mstrSQL &= " ," & mintTTENPO
            mstrSQL &= " ,0"
            mstrSQL &= " ," & mlngTJAN
            mstrSQL &= " ,1"
            mstrSQL &= " ,0"
            mstrSQL &= " ) "

            If fncsql_write_Exec() = False Then
                FncTANAKAN_MT1251_Sub = False
                Exit For
            End If

        Next
    End Function

    ''' <summary>
    '''  SYOHN_HからデータをTanakanSubへ登録する関数
    ''' </summary>
    ''' <param name="dtbTable">SYOHN_Hから取得してきたDataTable</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FncMain_To_TANAKAN_SET_GO(ByRef dtbTable As DataTable, ByVal gblnAllTenpoOnly As Boolean) As Boolean
        ' Passes gblnAllTenpoOnly through to the insert loop; the return follows the same
        ' True-until-failure pattern as FncTANAKAN_SET_MT0223_Go.
        FncMain_To_TANAKAN_SET_GO = True
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncMain_To_Tanakan_Sub(dtbTable, gblnAllTenpoOnly) = True Then
                Call mtrnOracle.Commit()
            Else
                FncMain_To_TANAKAN_SET_GO = False
            End If
        Else
            FncMain_To_TANAKAN_SET_GO = False
        End If
        Call sub接続終了()
    End Function

    ''' <summary>
    ''' インサートするサブルーチン
    ''' </summary>
    ''' <param name="dtbTable">SYOHN_Hから取得してきたDataTable</param>
    ''' <param name="gblnAllTenpoOnly">「全単」を入れる場合はTrue、それ以外はFalse</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FncMain_To_Tanakan_Sub(ByVal dtbTable As DataTable, ByVal gblnAllTenpoOnly As Boolean) As Boolean
        FncMain_To_Tanakan_Sub = True
        Dim intCount As Integer = 0

        ' A row is skipped only when gblnAllTenpoOnly is False and TENPO equals exactly 99999;
        ' with True, every row is inserted, and TENPO 100000 is inserted in both cases.
        For intCount = 0 To dtbTable.Rows.Count - 1
            Dim drwTable As DataRow = dtbTable.Rows(intCount)
            mintTTENPO = drwTable("TENPO")
            mlngTJAN = drwTable("SYOHN")

            '全単が含まれない時は全単のレコードはスルー
            If gblnAllTenpoOnly = False And mintTTENPO = 99999 Then Continue For

            'データの登録
            mstrSQL = ""
            mstrSQL &= " INSERT INTO  TANAKAN  ( "
            mstrSQL &= " KAISYA ,TENPO , TNMTNO ,TTENPO ,TBUMON ,TJAN ,TYOU , TANA ) VALUES ( "
            mstrSQL &= "  " & mintKAISYA
            mstrSQL &= " ," & mintTENPO
            mstrSQL &= " ," & mintTNMTNO
            mstrSQL &= " ," & mintTTENPO
            mstrSQL &= " ,0"
            mstrSQL &= " ," & mlngTJAN
            mstrSQL &= " ,1"
            mstrSQL &= " ,0"
            mstrSQL &= " ) "

            If fncsql_write_Exec() = False Then
                FncMain_To_Tanakan_Sub = False
                Exit For
            End If

        Next
    End Function

    ''' <summary>
    ''' Wraps FncTANAKAN_SET_SK2512 in the delete/insert/commit sequence; does not reset mintCount.
    ''' </summary>
    Public Function FncTANAKAN_SET_SK2512_Go(ByVal strTenpoSql As String, _
                               ByVal strKisetuSql As String, _
                               ByVal strDateSql As String) As Boolean
        FncTANAKAN_SET_SK2512_Go = False
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_SET_SK2512(strTenpoSql, strKisetuSql, strDateSql) = True Then
                Call mtrnOracle.Commit()
                FncTANAKAN_SET_SK2512_Go = True
            End If
        End If
        Call sub接続終了()
    End Function
    ''' <summary>
    ''' Each fragment is appended directly after its column name, so it must start with a
    ''' comparison, e.g. strTenpoSql = "BETWEEN 1 AND 5" gives "AND TENPO BETWEEN 1 AND 5".
    ''' </summary>
    Public Function FncTANAKAN_SET_SK2512(ByVal strTenpoSql As String, _
                               ByVal strKisetuSql As String, _
                               ByVal strDateSql As String) As Boolean
        mstrSQL = " INSERT INTO TANAKAN "
        mstrSQL &= "          ( KAISYA ,"
        mstrSQL &= "            TENPO  ,"
        mstrSQL &= "            TNMTNO ,"
        mstrSQL &= "            TTENPO ,"
        mstrSQL &= "            TBUMON ,"
        mstrSQL &= "            TJAN   ,"
        mstrSQL &= "            TYOU   ,"
        mstrSQL &= "            TANA   )"
        mstrSQL &= " SELECT     " & mintKAISYA & ","
        mstrSQL &= "            " & mintTENPO & ","
        mstrSQL &= "            " & mintTNMTNO & ","
        mstrSQL &= "            NVL(TENPO, 0)  ,"
        mstrSQL &= "            NVL(BUMON, 0)  ,"
        mstrSQL &= "            NVL(CD, 0)  ,"
        mstrSQL &= "            1,"
        mstrSQL &= "            0"
        mstrSQL &= " FROM  SYOHN "
        mstrSQL &= " WHERE KAISYA = " & mintKAISYA
        mstrSQL &= "   AND TENPO  " & strTenpoSql
        mstrSQL &= "   AND KISETU " & strKisetuSql
        mstrSQL &= "   AND SSDATE " & strDateSql
        Return fncsql_write_Exec()
    End Function

    ''' <summary>
    ''' 店が日付の比較でもう売れないはずのモノの店別数量をテーブルに登録する関数
    ''' </summary>
    ''' <param name="dtbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncTANAKAN_SK5997_SET(ByVal dtbTable As DataTable) As Boolean
        ' Same pattern as fncTANAKAN_MT1251_SET, but the insert loop reads the JAN column instead
        ' of SYOHN.
        fncTANAKAN_SK5997_SET = False
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_SK5997_Sub(dtbTable) = True Then
                Call mtrnOracle.Commit()
                fncTANAKAN_SK5997_SET = True
            End If
        End If
        Call sub接続終了()
    End Function
    Public Function FncTANAKAN_SK5997_Sub(ByVal dtbTable As DataTable) As Boolean
        FncTANAKAN_SK5997_Sub = True

        Dim intCount As Integer = 0

        For intCount = 0 To dtbTable.Rows.Count - 1
            Dim drwTable As DataRow = dtbTable.Rows(intCount)
            mintTTENPO = drwTable("TENPO")
            ' TBUMON is always 0 for these rows, whatever the source table holds.
            mintTBUMON = 0
            mlngTJAN = drwTable("JAN")
            'データの登録
            mstrSQL = ""
            mstrSQL &= " INSERT INTO  TANAKAN  ( "
            mstrSQL &= " KAISYA ,TENPO , TNMTNO ,TTENPO ,TBUMON ,TJAN ,TYOU , TANA ) VALUES ( "
            mstrSQL &= "  " & mintKAISYA
            mstrSQL &= " ," & mintTENPO
            mstrSQL &= " ," & mintTNMTNO
            mstrSQL &= " ," & mintTTENPO
            mstrSQL &= " ," & mintTBUMON
            mstrSQL &= " ," & mlngTJAN
            mstrSQL &= " ,1"
            mstrSQL &= " ,0"
            mstrSQL &= " ) "

            If fncsql_write_Exec() = False Then
                FncTANAKAN_SK5997_Sub = False
                Exit For
            End If

        Next
    End Function

    ''' <summary>
    ''' SK5998の抽出条件で取得してきた、当時一緒に売れていたモノ１アイテムをゲットするSQL文を引き受けて、テーブルに登録する関数
    ''' </summary>
    ''' <param name="dtbTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncTANAKAN_SK5998_SET(ByVal dtbTable As DataTable) As Boolean
        ' Returns True only after the delete, every insert and the commit have succeeded.
        fncTANAKAN_SK5998_SET = False
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_SK5998_Sub(dtbTable) = True Then
                Call mtrnOracle.Commit()
                fncTANAKAN_SK5998_SET = True
            End If
        End If
        Call sub接続終了()
    End Function
    Public Function FncTANAKAN_SK5998_Sub(ByVal dtbTable As DataTable) As Boolean
        FncTANAKAN_SK5998_Sub = True

        Dim intCount As Integer = 0

        For intCount = 0 To dtbTable.Rows.Count - 1
            Dim drwTable As DataRow = dtbTable.Rows(intCount)
            mintTTENPO = drwTable("GTENPO")
            ' The TENPOJAN_KOSU column value is written into TBUMON, and GTENPO and GSYOHN supply
            ' the store and code.
            mintTBUMON = drwTable("TENPOJAN_KOSU")
            mlngTJAN = drwTable("GSYOHN")
            'データの登録
            mstrSQL = ""
            mstrSQL &= " INSERT INTO  TANAKAN  ( "
            mstrSQL &= " KAISYA ,TENPO , TNMTNO ,TTENPO ,TBUMON ,TJAN ,TYOU , TANA ) VALUES ( "
            mstrSQL &= "  " & mintKAISYA
            mstrSQL &= " ," & mintTENPO
            mstrSQL &= " ," & mintTNMTNO
            mstrSQL &= " ," & mintTTENPO
            mstrSQL &= " ," & mintTBUMON
            mstrSQL &= " ," & mlngTJAN
            mstrSQL &= " ,1"
            mstrSQL &= " ,0"
            mstrSQL &= " ) "

            If fncsql_write_Exec() = False Then
                FncTANAKAN_SK5998_Sub = False
                Exit For
            End If

        Next
    End Function

    ''' <summary>
    ''' 集計明細をtanakansubに登録する関数
    ''' </summary>
    ''' <param name="strSQL_Where">WHERE句の文字列</param>
    ''' <param name="blnGBUMON">部門にデータを入れなければならない場合はTrue、そうでない場合はFalse</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fncTANAKAN_集計明細_SET(ByVal strSQL_Where As String, ByVal blnGBUMON As Boolean) As Boolean
        ' Deletes the key's rows, then inserts from SYOHN filtered by the caller's WHERE text;
        ' commits only if both succeed.
        fncTANAKAN_集計明細_SET = False
        mintCount = 0
        Call sub接続開始(Application.StartupPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If FncTANAKAN_集計明細_Sub(strSQL_Where, blnGBUMON) = True Then
                Call mtrnOracle.Commit()
                fncTANAKAN_集計明細_SET = True
            End If
        End If
        Call sub接続終了()
    End Function
    ''' <summary>
    ''' The INSERT has no column list, so it relies on TANAKAN's column order matching these eight
    ''' values: company, store, number, A.TENPO, department or 0, A.CD, 1, 0.
    ''' </summary>
    Public Function FncTANAKAN_集計明細_Sub(ByVal strSQL_Where As String, ByVal blnGBUMON As Boolean) As Boolean
        FncTANAKAN_集計明細_Sub = True

        mstrSQL = ""
        mstrSQL &= " INSERT INTO TANAKAN "
        mstrSQL &= "  SELECT " & mintKAISYA
        mstrSQL &= " ," & mintTENPO
        mstrSQL &= " ," & mintTNMTNO
        mstrSQL &= " ,A.TENPO "
        ' With blnGBUMON False, TBUMON is 0 for every inserted row instead of A.BUMON.
        If blnGBUMON Then
            mstrSQL &= " ,A.BUMON "
        Else
            mstrSQL &= " ,0 "
        End If
        mstrSQL &= " ,A.CD "
        mstrSQL &= " ,1,0 "
        mstrSQL &= " FROM SYOHN A "
        ' Appended right after "FROM SYOHN A", so the text must begin with its own WHERE keyword
        ' and can refer to the alias A.
        mstrSQL &= strSQL_Where
        If fncsql_write_Exec() = False Then
            FncTANAKAN_集計明細_Sub = False
        End If

    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and stores the number of the key's rows in
    ''' mintCount; returns False only when the query raises an error.
    ''' </summary>
    Public Function FncTANAKAN_SUB_Count() As Boolean

        FncTANAKAN_SUB_Count = True
        Call sub接続開始(Application.StartupPath)
        mstrSQL = ""
        mstrSQL &= " SELECT COUNT(*) FROM  TANAKAN "
        mstrSQL &= "   WHERE  KAISYA = " & mintKAISYA
        mstrSQL &= "     AND  TENPO  = " & mintTENPO
        mstrSQL &= "     AND  TNMTNO = " & mintTNMTNO
        mintCount = 0
        ' COUNT(*) always yields one row, so fncSQL_Read_Exec returns False here only after an
        ' exception.
        If fncSQL_Read_Exec(mstrSQL) = True Then
            With drdMate
                If .Read = True Then
                    mintCount = .Item(0)
                End If
            End With
        Else
            FncTANAKAN_SUB_Count = False
        End If
        ' Closes the reader left open by fncSQL_Read_Exec on both the success and the failure
        ' path.
        If drdMate IsNot Nothing Then drdMate.Close()
        Call sub接続終了()
    End Function

    ''' <summary>
    ''' Does not open a connection itself; it depends on the caller having one open, as in
    ''' FncTANAKAN_SET_MT0211_Go.
    ''' </summary>
    Public Function FncTANAKAN_SUB_Table_Get(ByRef dtbTable As DataTable) As Boolean

        FncTANAKAN_SUB_Table_Get = True
        mstrSQL = ""
        mstrSQL &= "  SELECT NVL(TTENPO , 0 ) AS TTENPO "
        mstrSQL &= "       ,NVL(TBUMON , 0 ) AS TBUMON "
        mstrSQL &= "       ,NVL(TJAN   , 0 ) AS TJAN "
        mstrSQL &= "    FROM TANAKAN "
        mstrSQL &= "   WHERE KAISYA = " & mintKAISYA
        mstrSQL &= "     AND TENPO  = " & mintTENPO
        mstrSQL &= "     AND TNMTNO = " & mintTNMTNO
        ' Sorts by the first two selected columns, TTENPO then TBUMON; NVL turns null columns into
        ' 0.
        mstrSQL &= " ORDER BY 1 , 2 "

        ' Cleared before loading, so on failure the caller gets an empty or partly loaded table
        ' rather than stale rows.
        dtbTable.Clear()

        Try
            With mcmdMate
                .CommandText = mstrSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            ' OverwriteChanges replaces the current and original values of any existing rows with
            ' the loaded data.
            dtbTable.Load(drdMate, LoadOption.OverwriteChanges)

        Catch ex As Exception
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, mstrSQL, Nothing)
            FncTANAKAN_SUB_Table_Get = False
        End Try

        If drdMate IsNot Nothing AndAlso drdMate.IsClosed = False Then
            drdMate.Close()
        End If

    End Function

    ''' <summary>
    ''' Runs inside the current transaction, so a later failed insert rolls back this delete too and
    ''' the previous rows remain.
    ''' </summary>
    Public Function FncTANAKAN_SUB_Delete() As Boolean

        mstrSQL = ""
        mstrSQL &= " DELETE FROM  TANAKAN "
        mstrSQL &= "   WHERE  KAISYA = " & mintKAISYA
        mstrSQL &= "     AND  TENPO  = " & mintTENPO
        mstrSQL &= "     AND  TNMTNO = " & mintTNMTNO
        Return fncsql_write_Exec()
    End Function

    ''' <summary>
    ''' On success the reader is left open for the caller to read and close; a result with no rows
    ''' returns False and also leaves the reader open.
    ''' </summary>
    Private Function fncSQL_Read_Exec(ByVal strSQL As String) As Boolean

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            drdMate = mcmdMate.ExecuteReader
            If drdMate.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, strSQL, Nothing)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Executes whatever mstrSQL holds inside mtrnOracle; BeginTransaction must have been called on
    ''' the current connection before it runs.
    ''' </summary>
    Private Function fncsql_write_Exec() As Boolean
        Try
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = mstrSQL
                .Connection = mcnnMate
            End With
            ' Set on every call because the command object is shared with the read methods, which
            ' do not set a transaction.
            mcmdMate.Transaction = mtrnOracle
            Call mcmdMate.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' Rolls back the whole transaction, undoing the delete and every earlier insert of
            ' this run; callers then skip Commit because False is returned.
            Call mtrnOracle.Rollback()
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, mstrSQL, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On failure of either the start call or the database open, a message box is shown and the
    ''' process exits with code 1, so callers never see a failed open.
    ''' </summary>
    Private Sub sub接続開始(ByVal strPath As String)
        With mobjcommDB
            .mstrPATH = strPath
            If .pfc共通開始(True) = False Then
                MsgBox("プログラム開始できませんでした。強制終了いたします。")
                Environment.Exit(1)
            End If
            If .pfcDBOpen() = False Then
                MsgBox("データベースに接続できませんでした。強制終了いたします。")
                Environment.Exit(1)
            End If
            ' Adopts the helper's connection, so BeginTransaction and all commands below use it.
            mcnnMate = .mcnnMate
        End With

    End Sub

    ''' <summary>
    ''' Closes the helper's connection and then replaces the helper with a new instance; mcnnMate
    ''' still points to the closed connection until the next sub接続開始.
    ''' </summary>
    Private Sub sub接続終了()
        With mobjcommDB
            .mbln起動終了No_Log = True
            Call .psb共通終了()
            .mcnnMate.Close()
        End With
        mobjcommDB = New clsCommDB.mclsCommDB
    End Sub

    ''' <summary>
    ''' Like FncTANAKAN_SET_SK2512_Go, but the startup path comes from the caller and the fragments
    ''' are used by fncTANAKAN_SUB_Insert_JAN.
    ''' </summary>
    Public Function fncTANAKAN_SUB_SET(ByVal strPath As String, _
                               ByVal strTenpoSql As String, _
                               ByVal strKisetuSql As String, _
                               ByVal strDateSql As String) As Boolean
        fncTANAKAN_SUB_SET = False
        Call sub接続開始(strPath)
        mtrnOracle = mcnnMate.BeginTransaction
        If FncTANAKAN_SUB_Delete() = True Then
            If fncTANAKAN_SUB_Insert_JAN(strTenpoSql, strKisetuSql, strDateSql) = True Then
                Call mtrnOracle.Commit()
                fncTANAKAN_SUB_SET = True
            End If
        End If
        Call sub接続終了()
    End Function

    Public Function fncTANAKAN_SUB_Insert_JAN(ByVal strTenpoSql As String, _
                               ByVal strKisetuSql As String, _
                               ByVal strDateSql As String) As Boolean
        mstrSQL = " INSERT INTO TANAKAN "
        mstrSQL &= "          ( KAISYA ,"
        mstrSQL &= "            TENPO  ,"
        mstrSQL &= "            TNMTNO ,"
        mstrSQL &= "            TTENPO ,"
        mstrSQL &= "            TBUMON ,"
        mstrSQL &= "            TJAN   ,"
        mstrSQL &= "            TYOU   ,"
        mstrSQL &= "            TANA   )"
        mstrSQL &= " SELECT     " & mintKAISYA & ","
        mstrSQL &= "            " & mintTENPO & ","
        mstrSQL &= "            " & mintTNMTNO & ","
        mstrSQL &= "            NVL(TENPO, 0)  ,"
        mstrSQL &= "            NVL(BUMON, 0)  ,"
        mstrSQL &= "            NVL(CD, 0)  ,"
        mstrSQL &= "            1,"
        mstrSQL &= "            0"
        mstrSQL &= " FROM  SYOHN "
        mstrSQL &= " WHERE KAISYA = " & mintKAISYA
        ' Unlike FncTANAKAN_SET_SK2512, these fragments are appended with no column name, so each
        ' must carry its own condition, e.g. " AND TENPO = 3".
        mstrSQL &= strTenpoSql
        mstrSQL &= strKisetuSql
        mstrSQL &= strDateSql
        Return fncsql_write_Exec()
    End Function


End Class
