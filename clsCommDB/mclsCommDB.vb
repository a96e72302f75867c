Option Strict Off
Option Explicit On

Imports System.Data.OracleClient
Imports System.IO

''' <summary>
''' A caller sets mstrPATH, calls pfc共通開始 to load the connection string, then pfcDBOpen; psb共通終了
''' ends the run with an END log line.
''' </summary>
Public Class mclsCommDB

    Public mstrPATH As String
    Public mcnnMate As OracleConnection
    ''' <summary>
    ''' When True, the START and END lines are skipped; ERR lines are still written.
    ''' </summary>
    Public mbln起動終了No_Log As Boolean

    Private mstrConnect As String
    Private Const mcstrINI As String = "clsCommDB.ini"
    Private Const mcstrLOG As String = "clsCommDB.log"

    ''' <summary>
    ''' 共通開始：mstrPATHの設定ファイル（接続文字列）を読む関数
    ''' </summary>
    ''' <param name="blnDB">呼出元は常にTrue</param>
    ''' <returns>設定ファイルを読めない場合はFalse</returns>
    Public Function pfc共通開始(ByVal blnDB As Boolean) As Boolean
        Try
            ' The whole file, trimmed, is the connection string; a missing or unreadable file
            ' returns False before any START line is logged.
            mstrConnect = File.ReadAllText(Path.Combine(mstrPATH, mcstrINI)).Trim
        Catch ex As Exception
            Return False
        End Try
        If mbln起動終了No_Log = False Then
            Call subログ出力("START", "")
        End If
        Return True
    End Function

    ''' <summary>
    ''' 設定の接続文字列でmcnnMateを開く関数
    ''' </summary>
    ''' <returns>開けない場合はFalse</returns>
    Public Function pfcDBOpen() As Boolean
        Try
            ' Any failure here, such as a database that cannot be reached, comes back as False
            ' rather than as an exception.
            mcnnMate = New OracleConnection
            mcnnMate.ConnectionString = mstrConnect
            mcnnMate.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub psb共通終了()
        If mbln起動終了No_Log = False Then
            Call subログ出力("END", "")
        End If
    End Sub

    Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strSQL As String, ByVal exERR As Exception)
        Call subログ出力("ERR " & strPGMID, strSQL)
    End Sub

    Private Sub subログ出力(ByVal strKIND As String, ByVal strText As String)
        ' Appends one line (the timestamp, then for example "ERR clsTANAKAN_SUB", then the SQL)
        ' and creates the log if it is absent; a failed write throws to the caller.
        File.AppendAllText(Path.Combine(mstrPATH, mcstrLOG), _
                           Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & strKIND & " " & strText & vbCrLf)
    End Sub

End Class
