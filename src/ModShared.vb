Imports System.IO

''' <summary>
''' State and helpers that FrmMain and FrmJuntar share: paths, the server login, the loaded sale
''' tables and their totals, the 7-Zip results, and the .dat and error log files.
''' </summary>
Module ModShared
    Public mPathRootBin As String
    Public strDatFile As String
    Public strServerName As String
    Public mStrSQLPdvSvr As String
    Public mStrSQLPdvUsr As String
    Public mStrSQLPdvPas As String
    Public mStrFechaVta As String
    Public mStr7zMsg As String
    Public mStr7zMsgError As String

    Public mDtFecVta As Date
    Public PdvCta As New DataTable
    Public PdvCdx As New DataTable
    Public PdvPag As New DataTable

    Public decSubTotal, decIva, decTotal, decAbierto, decDiasAnt As Decimal
    Public intMin, intMax, intTotRec, intInicial, intFinal, intRecs As Integer
    Public intCtas, intCtasAbierto, intCtasDiasAnt As Integer
    Public mExitCode As Integer

    Public mlstResourceFiles As New List(Of String)

    ''' <summary>
    ''' Appends a dated line to ErrLog.txt in mPathRootBin.
    ''' </summary>
    Public Sub WriteErrLog(ByVal strMessage As String)
        File.AppendAllText(mPathRootBin & "ErrLog.txt", Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & " - " & strMessage & vbCrLf)
    End Sub

    ''' <summary>
    ''' Reads strServerName from strDatFile. A missing file is written with the default instance
    ''' of this machine.
    ''' </summary>
    Public Sub ReadDatFile()
        If File.Exists(strDatFile) Then
            strServerName = File.ReadAllText(strDatFile).Trim()
        Else
            strServerName = Net.Dns.GetHostName() & "\SQLEXPRESS,1433"
            WriteDatFile()
        End If
    End Sub

    Public Sub WriteDatFile()
        File.WriteAllText(strDatFile, strServerName)
    End Sub

    ''' <summary>
    ''' Indexes the rows of a table by the text of one column, for lookups by an old key.
    ''' </summary>
    Public Function BuildIndex(ByVal dt As DataTable, ByVal intColumn As Integer) As Dictionary(Of String, DataRow)
        Dim dic As New Dictionary(Of String, DataRow)
        For Each dr As DataRow In dt.Rows
            dic(dr(intColumn).ToString()) = dr
        Next
        Return dic
    End Function
End Module
