' Reads a text file into a string array, turns a value into a single-quoted literal or the word
' NULL, and appends timestamped lines to three logs under mPathDocs\WSDL\Logs. FileToArray reports
' read failures through WriteErrorLog and sets the shared mBolProcessError flag. Each log line
' carries mIp, mDllRFC, mDllCorreo and mDllTicket, so those should be set before logging.
Imports System.IO

Module modFunctions

    Public Function FileToArray(ByVal filePath As String) As String()
        Dim arr As ArrayList = New ArrayList()
        Dim objReader As StreamReader = Nothing
        Try
            objReader = New StreamReader(filePath)
            ' Peek returns -1 at end of stream, so an empty file yields an empty array.
            Do While objReader.Peek() >= 0
                arr.Add(objReader.ReadLine())
            Loop
        Catch ex As Exception
            WriteErrorLog(ex.Message)
            mBolProcessError = True
        Finally
            If Not objReader Is Nothing Then
                objReader.Close()
            End If
        End Try
        ' Reached even after an exception, returning only the lines read before the failure.
        Return CType(arr.ToArray(GetType(String)), String())
    End Function

    Public Function PreparaStr(ByVal strValor As String) As String
        If strValor.Trim() = "" Then
            Return "NULL"
        Else
            ' Example: " O'Hara " becomes " O''Hara ", then is trimmed and wrapped to 'O''Hara'.
            strValor = Replace(strValor, "'", "''")
            Return "'" + strValor.Trim() + "'"
        End If
    End Function

    Public Sub WriteErrorLog(ByVal str As String)
        ' Any failure, such as a locked file, is swallowed so logging never throws to the caller.
        Try
            Directory.CreateDirectory(mPathDocs + "\WSDL\Logs")
            Dim dateTime As String
            dateTime = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff tt")
            Dim swLog As New StreamWriter(mPathDocs + "\WSDL\Logs\err.log", True)
            swLog.WriteLine("<<- " & dateTime & " ->>  " & mIp & " - " & mDllRFC & " - " & mDllCorreo & " - " & mDllTicket & " : " & str)
            swLog.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same format and error handling as WriteErrorLog, but appends to fact.log.
    ''' </summary>
    Public Sub WriteFactLog(ByVal str As String)
        Try
            Directory.CreateDirectory(mPathDocs + "\WSDL\Logs")
            Dim dateTime As String
            dateTime = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff tt")
            Dim swLog As New StreamWriter(mPathDocs + "\WSDL\Logs\fact.log", True)
            swLog.WriteLine("<<- " & dateTime & " ->>  " & mIp & " - " & mDllRFC & " - " & mDllCorreo & " - " & mDllTicket & " : " & str)
            swLog.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same format and error handling as WriteErrorLog, but appends to email.log.
    ''' </summary>
    Public Sub WriteEmailLog(ByVal str As String)
        Try
            Directory.CreateDirectory(mPathDocs + "\WSDL\Logs")
            Dim dateTime As String
            dateTime = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:ffff tt")
            Dim swLog As New StreamWriter(mPathDocs + "\WSDL\Logs\email.log", True)
            swLog.WriteLine("<<- " & dateTime & " ->>  " & mIp & " - " & mDllRFC & " - " & mDllCorreo & " - " & mDllTicket & " : " & str)
            swLog.Close()
        Catch ex As Exception

        End Try
    End Sub
End Module
