' Prints an image file through a Gnostice DocumentPrinter from a form that keeps itself hidden.
' StartPrintingImages reads page and printer settings from PageSettings.xml and hands them to
' GnosticePrintImage, which loads the file, applies auto-rotate and page position from the
' registry, scales automatically and prints all pages. ProPrintImage is a separate path: it picks
' a per-printer settings XML by the printer name stored in the registry, may zero the margins, and
' chooses all, odd, even or a page range from registry values before printing. Both printing
' functions close and dispose the printer object after printing or after an error, and report the
' outcome as a Boolean.
Imports System.Drawing.Printing

Imports System.Math
Imports System.IO

Imports ElnetoShared.CYSUtil
Imports ElnetoShared.CYSUtil_Fonts_DLLImport

Friend Class frmPrintIMAGE

    Private m_currentPage As Integer

    ''' <summary>
    ''' Returns True only when printing and cleanup finish without error. Any error jumps to
    ''' ErrHandler, which releases the printer object and shows the reason, then the file and
    ''' printer names, in two OK/Cancel message boxes. iSection is advanced through the steps but
    ''' this handler does not report it.
    ''' </summary>
    Public Function GnosticePrintImage(ByVal imagePathName As String, ByVal myPageSettings As PageSettings, ByVal myPrinterSettings As PrinterSettings) As Boolean
        On Error GoTo ErrHandler

        Me.Visible = False

        ' Set first because ErrHandler never assigns the result, so any jump there ends the
        ' function returning False.
        GnosticePrintImage = False
        Dim procName As String = "GnosticePrintImage"        'This should be set to the specific procedure name this error is associated with

        Global_Renamed.WriteToLog(procName, "Using print settings to print file " & imagePathName & " to printer " & myPrinterSettings.PrinterName)

        Dim iSection As Integer
        iSection = 2

        iSection = 4

        Dim printImage As Gnostice.Printer.DocumentPrinter
        printImage = New Gnostice.Printer.DocumentPrinter

        iSection = 6
        printImage.LoadDocument(imagePathName)
        iSection = 8
        ' Registry values come back as strings; a missing key falls back to the text of False, so
        ' CBool yields False and auto-rotate stays off unless True was saved.
        printImage.AutoRotate = CBool(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImageAutoRotateWanted", CStr(False)))
        Dim offsetHardMargins As Boolean = CBool(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImageOffsetHardMarginsWanted", CStr(False)))

        iSection = 10
        'using a place holder so I can use the gnostice.core.printer.pageposition, just not the core.printer, in order to pass it to the printer
        Dim pagePlacement As Gnostice.Core.Printer.PagePosition
        pagePlacement = New Gnostice.Core.Printer.PagePosition

        'just to prevent cast errors, get the settings as strings from the registry then convert them to integers then populate into the core place holder object reference
        pagePlacement.Horizontal = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePagePositionHorizontal", CStr(0)))
        pagePlacement.Vertical = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePagePositionVertical", CStr(0)))

        'set the gnostice page placement per instructions above
        printImage.PagePositioning.Horizontal = pagePlacement.Horizontal
        printImage.PagePositioning.Vertical = pagePlacement.Vertical

        iSection = 12
        ' Scaling is fixed to Automatic here, while ProPrintImage reads it from the
        ' ImagePageScaling registry value.
        printImage.PageScaling = Gnostice.Core.Printer.PageScalingOptions.Automatic

        iSection = 14
        ' The caller's settings replace the print document's defaults before Print, so they decide
        ' paper, margins and the target printer.
        printImage.PrintDocument.DefaultPageSettings = myPageSettings
        printImage.PrintDocument.PrinterSettings = myPrinterSettings

        iSection = 16
        ' Every page is printed on this path; the page-type and range values that ProPrintImage
        ' reads play no part here.
        printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.AllPages

        iSection = 20
        printImage.Print(imagePathName)

        iSection = 22
        ' The document is closed and disposed here after a print, and in the handler after an error.
        printImage.CloseDocument()

        printImage.Dispose()
        printImage = Nothing
        pagePlacement = Nothing
        myPageSettings = Nothing
        myPrinterSettings = Nothing

        Return True

ErrHandler:

        ' printImage is still Nothing if the error comes before the DocumentPrinter is created,
        ' for example in the log call, so cleanup is skipped then.
        If Not printImage Is Nothing Then
            printImage.CloseDocument()
            printImage.Dispose()
        End If

        Const userResps As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.OkCancel
        Dim msg As String

        msg = "Error occurred.  Reason: " & Err.Description
        Global_Renamed.YSUtil_MsgBox(msg, userResps, Global_Renamed.m_section & ".GnosticePrintImage")
        msg = "More Information => FileName: " & imagePathName & "; Printer: " & myPrinterSettings.PrinterName
        Global_Renamed.YSUtil_MsgBox(msg, userResps, Global_Renamed.m_section & ".GnosticePrintImage")

    End Function

    Private Sub Form_Initialize_Renamed()

        'load the form but stop it from accusing anyone of being an unterminated wacko
        Me.Visible = False

    End Sub

    ''' <summary>
    ''' Load, Activated and Shown each set Visible to False, and Load and Activated also drop the
    ''' taskbar button, so the form is hidden again at each of those points.
    ''' </summary>
    Private Sub frmPrintIMAGE_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.ShowInTaskbar = False
        Me.Visible = False

    End Sub

    Private Sub frmPrintIMAGE_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        Me.Visible = False

    End Sub

    Private Sub frmPrintIMAGE_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Me.ShowInTaskbar = False
        Me.Visible = False

    End Sub

    ''' <summary>
    ''' Shows no message box: any exception, with its inner exceptions, is only written to the log
    ''' and the function returns False. The result becomes True only after Print, CloseDocument and
    ''' Dispose have all succeeded.
    ''' </summary>
    Public Function ProPrintImage(ByVal imagePathName As String) As Boolean

        Dim functionReturnValue As Boolean
        Dim printImage As Gnostice.Printer.DocumentPrinter = Nothing

        Try

            Me.Visible = False

            functionReturnValue = False

            Dim offsetHardMargins As Boolean

            Dim myPageSettings As PageSettings
            Dim myPrinterSettings As PrinterSettings
            Dim pagePlacement As Gnostice.Core.Printer.PagePosition

            Dim the_Document_Printer_name As String
            the_Document_Printer_name = GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "SettingsPrinterName", "")

            Global_Renamed.WriteToLog("ProPrintImage", "Using print settings to print file " & imagePathName & " to printer " & the_Document_Printer_name)

            Dim iSection As Integer
            iSection = 2

            iSection = 4
            myPrinterSettings = Nothing

            ' The settings file is chosen per printer: the stored printer name is passed through
            ' YSUtil_MakeValidFileName and wrapped as "PageSettings - <name>.xml".
            myPageSettings = Global_Renamed.FetchPageSettings("PageSettings - " & ElnetoShared.CYSUtil.YSUtil_MakeValidFileName(the_Document_Printer_name) & ".xml")

            ' Printer settings are taken from inside the loaded page settings when both exist;
            ' otherwise myPrinterSettings stays Nothing and the print document keeps its own
            ' printer settings.
            If Not myPageSettings Is Nothing Then
                If Not myPageSettings.PrinterSettings Is Nothing Then
                    myPrinterSettings = myPageSettings.PrinterSettings
                End If
            End If

            iSection = 6
            printImage = New Gnostice.Printer.DocumentPrinter
            printImage.LoadDocument(imagePathName)

            iSection = 8
            printImage.AutoRotate = CBool(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImageAutoRotateWanted", CStr(False)))
            offsetHardMargins = CBool(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImageOffsetHardMarginsWanted", CStr(False)))

            iSection = 10
            'using a place holder so I can use the gnostice.core.printer.pageposition, just not the core.printer, in order to pass it to the printer
            pagePlacement = New Gnostice.Core.Printer.PagePosition

            'just to prevent cast errors, get the settings as strings from the registry then convert them to integers then populate into the core place holder object reference
            pagePlacement.Horizontal = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePagePositionHorizontal", CStr(0)))
            pagePlacement.Vertical = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePagePositionVertical", CStr(0)))

            'set the gnostice page placement per instructions above
            printImage.PagePositioning.Horizontal = pagePlacement.Horizontal
            printImage.PagePositioning.Vertical = pagePlacement.Vertical

            iSection = 12
            ' The stored integer is assigned straight to PageScaling, with 0 used when the key is
            ' missing.
            printImage.PageScaling = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePageScaling", CStr(0)))

            ' Unless the hard-margin offset is wanted, all four margins are zeroed on the loaded
            ' page settings before they reach the print document; if myPageSettings is Nothing,
            ' the exception raised here ends in the Catch.
            If offsetHardMargins = False Then

                myPageSettings.Margins.Left = 0
                myPageSettings.Margins.Right = 0
                myPageSettings.Margins.Top = 0
                myPageSettings.Margins.Bottom = 0

            End If

            Global_Renamed.WriteToLog("ProPrintPDF", "Margins (L,R,T,B): " & myPageSettings.Margins.Left & ", " & myPageSettings.Margins.Right & ", " & myPageSettings.Margins.Top & ", " & myPageSettings.Margins.Bottom)

            iSection = 14
            printImage.PrintDocument.DefaultPageSettings = myPageSettings
            If Not myPrinterSettings Is Nothing Then printImage.PrintDocument.PrinterSettings = myPrinterSettings

            iSection = 16
            Dim pageTypesToPrint As Integer
            Dim pageRangeFrom As Integer
            Dim pageRangeTo As Integer
            ' ImagePageTypes 0 means all pages or a range, 1 odd pages, 2 even pages;
            ' ImagePageFrom and ImagePageTo form a range only when both are non-zero.
            pageTypesToPrint = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePageTypes", CStr(0)))
            pageRangeFrom = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePageFrom", CStr(0)))
            pageRangeTo = CInt(GetSetting(Global_Renamed.m_appTitle, Global_Renamed.m_section, "ImagePageTo", CStr(0)))

            ' For any non-zero type this picks odd for 1 and even for every other value, so a
            ' value such as 3 ends as even because the Select Case below finds no matching case.
            If pageTypesToPrint <> 0 Then

                If pageTypesToPrint = 1 Then

                    printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.OddPages
                    WriteToLog("ProPrintImage", "Printing just Odd pages")

                Else

                    printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.EvenPages
                    WriteToLog("ProPrintImage", "Printing just Even pages")

                End If
            End If

            If pageTypesToPrint = 0 Then

                ' Both ends must be non-zero; a range with only one end set falls back to all
                ' pages.
                If pageRangeFrom <> 0 And pageRangeTo <> 0 Then

                    printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.CustomRange

                    printImage.PageSelection.CustomRange = pageRangeFrom & "-" & pageRangeTo
                    WriteToLog("ProPrintImage", "Printing pages " & pageRangeFrom & "-" & pageRangeTo)

                Else

                    printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.AllPages

                End If

            Else

                ' Repeats the choice above for types 1 and 2; case 0 cannot match because this
                ' branch runs only for non-zero types.
                Select Case pageTypesToPrint
                    Case 0
                        printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.AllPages
                    Case 1
                        printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.OddPages
                    Case 2
                        printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.EvenPages
                End Select

            End If

            ' if custom pages were chosen, there would not have been a "pagetypestoprint" setting expressing it
            If pageRangeFrom <> 0 And pageRangeTo <> 0 Then

                ' A range with both ends non-zero overrides any odd or even choice made above. For
                ' example, types 1, from 2, to 5 ends as CustomRange "2-5", and with types 0 the
                ' same range is set and logged twice.
                printImage.PageSelection.SelectionType = Gnostice.Core.Printer.PageSelectionType.CustomRange

                printImage.PageSelection.CustomRange = pageRangeFrom & "-" & pageRangeTo
                WriteToLog("ProPrintImage", "Printing pages " & pageRangeFrom & "-" & pageRangeTo)

            End If

            iSection = 20
            printImage.Print(imagePathName)

            iSection = 22
            printImage.CloseDocument()

            printImage.Dispose()
            printImage = Nothing
            pagePlacement = Nothing
            myPageSettings = Nothing
            myPrinterSettings = Nothing

            functionReturnValue = True

        Catch ex As Exception
            ' printImage starts as Nothing, so cleanup is skipped when the failure came before the
            ' DocumentPrinter was created, such as while fetching page settings.
            If Not printImage Is Nothing Then
                printImage.CloseDocument()
                printImage.Dispose()
            End If

            Dim msg As String = ex.Message
            ' Each inner exception message is appended on its own line after an arrow; an outer
            ' "A" with inner "B" logs "A" followed by "  --> B".
            Do While Not ex.InnerException Is Nothing

                ex = ex.InnerException
                msg &= vbCrLf & "  --> " & ex.Message
            Loop

            Global_Renamed.WriteToLog("AutoPrintPro.ProPrintImage", "Error occurred: " & msg)

        End Try

        ' Still False after any exception, since it is only set True once cleanup has finished.
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Returns True after GnosticePrintImage runs, whether it printed or failed, because that
    ''' function handles its own errors and the outcome is only logged here. False comes back only
    ''' when an error reaches this function's own handler, which shows the iSection value in an OK
    ''' message box, logs the file name and clears the error.
    ''' </summary>
    Public Function StartPrintingImages(ByVal imagefileName As String) As Boolean

        On Error GoTo ErrHandler

        Me.Visible = False

        StartPrintingImages = False
        Const procName As String = "PrintImage"        'This should be set to the specific procedure name this error is associated with

        Dim iSection As Integer
        iSection = 2

        Dim myPageSettings As PageSettings
        Dim myPrinterSettings As PrinterSettings

        iSection = 4
        ' Both settings objects are read from the same PageSettings.xml file, unlike the
        ' per-printer file used by ProPrintImage.
        myPageSettings = Global_Renamed.FetchPageSettings("PageSettings.xml")
        iSection = 6
        myPrinterSettings = Global_Renamed.FetchPrinterSettings("PageSettings.xml")

        Dim profileName As String
        ' The profile name falls back to "ElnetoSoftware - Outlook" when no current profile is
        ' stored.
        profileName = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "ElnetoSoftware - Outlook")

        Dim FitToResize As Boolean = CBool(GetSetting(profileName, Global_Renamed.m_section, "FitToResize", CStr(True)))
        Dim CenterPage As Boolean = CBool(GetSetting(profileName, Global_Renamed.m_section, "CenterPage", CStr(True)))

        iSection = 8
        If GnosticePrintImage(imagefileName, myPageSettings, myPrinterSettings) Then
            Global_Renamed.WriteToLog(procName, "Successfully printed " & imagefileName)
        Else
            Global_Renamed.WriteToLog(procName, "Erorr printing " & imagefileName)
        End If

        Return True

ErrHandler:

        Const userResps As Microsoft.VisualBasic.MsgBoxStyle = MsgBoxStyle.OkOnly
        Dim msg As String

        ' iSection shows how far the function got: 4 before reading page settings, 6 before
        ' reading printer settings, 8 before printing. The message calls this value a line.
        msg = "Error occurred at line " & iSection & ".  Reason: " & Err.Description
        Global_Renamed.YSUtil_MsgBox(msg, userResps, Global_Renamed.m_section & ".StartPrintingImages")
        Global_Renamed.WriteToLog("PrintImage", "Reprint with Gnostice " & imagefileName)
        ' Clearing the error lets the function end normally, returning the False assigned at its
        ' start.
        Err.Clear()

    End Function
End Class
