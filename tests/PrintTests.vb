Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' Prints through frmPrintIMAGE as the program does, to the CUPS-PDF printer "PDF", and counts
''' the pages of the PDF it writes.
''' </summary>
Public Class PrintTests
    Implements IDisposable

    Private ReadOnly m_image As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "three.tif")
    ''' <summary>
    ''' The constructor copies PageSettings.xml to this name and Dispose deletes it, so each test
    ''' starts with this settings file present.
    ''' </summary>
    Private ReadOnly m_proSettings As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PageSettings - PDF.xml")
    ''' <summary>
    ''' New PDFs are looked for in this folder; the constructor creates it so that the first listing
    ''' of it does not fail.
    ''' </summary>
    Private ReadOnly m_pdfFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
    Private ReadOnly m_printForm As New frmPrintIMAGE

    Public Sub New()
        ' xUnit builds a new instance for each test, so each one starts with the printer set to
        ' "PDF".
        SaveSetting(m_appTitle, m_section, "SettingsPrinterName", "PDF")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PageSettings.xml"), m_proSettings, True)
        Directory.CreateDirectory(m_pdfFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing the whole section also clears ImagePageTypes, ImagePageFrom and ImagePageTo,
        ' which a test may have set, so they don't reach the next test.
        DeleteSetting(m_appTitle, m_section)
        File.Delete(m_proSettings)
        m_printForm.Dispose()
    End Sub

    ''' <summary>
    ''' Runs the print and returns the page count of the PDF that appears for it.
    ''' </summary>
    Private Function PrintedPages(ByVal print As Func(Of Boolean)) As Integer
        ' Files already in the folder are left out, so only a PDF that appears after this print is
        ' counted.
        Dim before As String() = Directory.GetFiles(m_pdfFolder)
        Assert.True(print())
        ' The PDF may appear only after print returns, so the folder is polled every 200 ms for up
        ' to 60 seconds.
        Dim deadline As Date = Now.AddSeconds(60)
        Do While Now < deadline
            For Each pdf As String In Directory.GetFiles(m_pdfFolder).Except(before)
                Dim text As String = File.ReadAllText(pdf)
                ' A file not yet ending in %%EOF is still being written and is read again on the
                ' next pass. The \b keeps "/Type /Pages" out of the match, so a three-page PDF
                ' with its one page tree counts 3.
                If text.TrimEnd().EndsWith("%%EOF") Then Return Regex.Matches(text, "/Type\s*/Page\b").Count
            Next
            Thread.Sleep(200)
        Loop
        Throw New TimeoutException("No PDF was printed to " & m_pdfFolder)
    End Function

    <Fact>
    Public Sub StartPrintingImagesPrintsEveryPage()
        Assert.Equal(3, PrintedPages(Function() m_printForm.StartPrintingImages(m_image)))
    End Sub

    <Fact>
    Public Sub ProPrintImagePrintsTheSelectedPages()
        ' three.tif has three pages: the test expects 2 printed for type "1", 1 for type "2", and
        ' 2 for type "0" with the range 2 to 3.
        SaveSetting(m_appTitle, m_section, "ImagePageTypes", "1")
        Assert.Equal(2, PrintedPages(Function() m_printForm.ProPrintImage(m_image)))
        SaveSetting(m_appTitle, m_section, "ImagePageTypes", "2")
        Assert.Equal(1, PrintedPages(Function() m_printForm.ProPrintImage(m_image)))
        SaveSetting(m_appTitle, m_section, "ImagePageTypes", "0")
        SaveSetting(m_appTitle, m_section, "ImagePageFrom", "2")
        SaveSetting(m_appTitle, m_section, "ImagePageTo", "3")
        Assert.Equal(2, PrintedPages(Function() m_printForm.ProPrintImage(m_image)))
    End Sub

    <Fact>
    Public Sub ProPrintImageWithoutSettingsFileLogsTheError()
        Dim logFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintHelperGnostice.log")
        File.Delete(logFile)
        SaveSetting(m_appTitle, m_section, "SettingsPrinterName", "Missing")
        ' With the printer set to "Missing", the test expects ProPrintImage to return False and to
        ' write the error to the log rather than throw.
        Assert.False(m_printForm.ProPrintImage(m_image))
        Assert.Contains("AutoPrintPro.ProPrintImage: Error occurred: ", File.ReadAllText(logFile))
    End Sub

End Class
