Imports System.Drawing.Printing
Imports System.IO
Imports System.Xml.Serialization

Module Global_Renamed

    ' The app name and section of every registry setting the program reads.
    Public m_appTitle As String = "ElnetoSoftware"
    Public m_section As String = "PrintHelperGnostice"

    ''' <summary>
    ''' Appends a line with the time, the procedure's name and the message to the log in the
    ''' program's folder.
    ''' </summary>
    Public Sub WriteToLog(ByVal procName As String, ByVal message As String)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintHelperGnostice.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & procName & ": " & message & vbCrLf)
    End Sub

    Public Function YSUtil_MsgBox(ByVal message As String, ByVal style As MsgBoxStyle, ByVal title As String) As MsgBoxResult
        Return MsgBox(message, style, title)
    End Function

    ''' <summary>
    ''' The page settings, with their printer settings, saved in that XML file in the program's
    ''' folder; Nothing when there is no such file.
    ''' </summary>
    Public Function FetchPageSettings(ByVal fileName As String) As PageSettings
        Dim pathName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
        If Not File.Exists(pathName) Then Return Nothing
        Using reader As New StreamReader(pathName)
            Return CType(New XmlSerializer(GetType(PageSettings)).Deserialize(reader), PageSettings)
        End Using
    End Function

    Public Function FetchPrinterSettings(ByVal fileName As String) As PrinterSettings
        Return FetchPageSettings(fileName).PrinterSettings
    End Function

End Module
