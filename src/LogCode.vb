Imports System.IO
Imports System.Windows.Forms
Module LogCode
    ''' <summary>
    ''' Write the given string to the daily configuration log file (ConfigLog-yyyyMMdd.TXT)
    ''' </summary>
    ''' <param name="logtext">Text to be written to the log</param>
    ''' <remarks>
    ''' <para>Subroutine is NOT thread safe</para>
    ''' </remarks>
    Friend Sub WriteConfigLog(ByVal logtext As String)
        Debug.WriteLine(logtext)
        ' The file name uses the date at each call, so entries after midnight go to a new file
        ' beside the executable.
        Dim strPath As String = Path.Combine(Application.StartupPath, String.Format("ConfigLog-{0:yyyyMMdd}.TXT", DateTime.Now))
        ' Default sharing on a write stream lets only one writer open the file, so calls from
        ' several threads must be serialized by the caller.
        Dim fs As FileStream = New FileStream(strPath, FileMode.Append, FileAccess.Write)
        Dim sw As StreamWriter = New StreamWriter(fs)
        sw.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss} - {1}", DateTime.Now, logtext))
        sw.Close()
        sw.Dispose()
        sw = Nothing
        fs.Close()
        fs.Dispose()
        fs = Nothing
    End Sub
End Module
