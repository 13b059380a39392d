' Stand-in for the commercial document-printing library: the members the form calls, printing
' the pages of an image file through a System.Drawing.Printing.PrintDocument.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing

Namespace Gnostice.Core.Printer

    Public Enum PageScalingOptions
        Automatic = 0
    End Enum

    Public Enum PageSelectionType
        AllPages
        OddPages
        EvenPages
        CustomRange
    End Enum

    ''' <summary>
    ''' Horizontal 0, 1, 2: left, centre, right; Vertical 0, 1, 2: top, centre, bottom.
    ''' </summary>
    Public Class PagePosition
        Public Property Horizontal As Integer
        Public Property Vertical As Integer
    End Class

    Public Class PageSelection
        Public Property SelectionType As PageSelectionType
        ''' <summary>"from-to", 1-based and inclusive.</summary>
        Public Property CustomRange As String

        Public Function Includes(ByVal pageNumber As Integer) As Boolean
            Select Case SelectionType
                Case PageSelectionType.OddPages
                    Return pageNumber Mod 2 = 1
                Case PageSelectionType.EvenPages
                    Return pageNumber Mod 2 = 0
                Case PageSelectionType.CustomRange
                    Dim bounds() As String = CustomRange.Split("-"c)
                    Return pageNumber >= CInt(bounds(0)) AndAlso pageNumber <= CInt(bounds(1))
            End Select
            Return True
        End Function
    End Class

End Namespace

Namespace Gnostice.Printer

    Public Class DocumentPrinter
        Implements IDisposable

        Public Property AutoRotate As Boolean
        Public Property PagePositioning As New Core.Printer.PagePosition
        Public Property PageScaling As Core.Printer.PageScalingOptions
        Public Property PrintDocument As New PrintDocument
        Public Property PageSelection As New Core.Printer.PageSelection

        Private m_image As Image
        Private m_pageDimension As FrameDimension
        Private m_pageNumbers As List(Of Integer)
        Private m_nextPage As Integer

        ''' <summary>
        ''' Loads the image file; each frame of a multi-page image is a page.
        ''' </summary>
        Public Sub LoadDocument(ByVal path As String)
            m_image = Image.FromFile(path)
        End Sub

        ''' <summary>
        ''' Prints one page for each selected page of the image.
        ''' </summary>
        Public Sub Print(ByVal name As String)
            m_pageDimension = New FrameDimension(m_image.FrameDimensionsList(0))
            m_pageNumbers = Enumerable.Range(1, m_image.GetFrameCount(m_pageDimension)).Where(AddressOf PageSelection.Includes).ToList()
            m_nextPage = 0
            PrintDocument.DocumentName = name
            AddHandler PrintDocument.PrintPage, AddressOf PrintPage
            Try
                PrintDocument.Print()
            Finally
                RemoveHandler PrintDocument.PrintPage, AddressOf PrintPage
            End Try
        End Sub

        ''' <summary>
        ''' Draws the next selected page inside the margin bounds, turned, scaled and placed as set.
        ''' </summary>
        Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
            m_image.SelectActiveFrame(m_pageDimension, m_pageNumbers(m_nextPage) - 1)
            Dim area As Rectangle = e.MarginBounds
            ' The image's size in hundredths of an inch, the printer's page unit.
            Dim size As New SizeF(m_image.Width * 100.0F / m_image.HorizontalResolution, m_image.Height * 100.0F / m_image.VerticalResolution)
            Dim turned As Boolean = AutoRotate AndAlso (size.Width > size.Height) <> (area.Width > area.Height)
            If turned Then size = New SizeF(size.Height, size.Width)
            If PageScaling = Core.Printer.PageScalingOptions.Automatic Then
                Dim scale As Single = Math.Min(area.Width / size.Width, area.Height / size.Height)
                size = New SizeF(size.Width * scale, size.Height * scale)
            End If
            Dim x As Single = area.Left + (area.Width - size.Width) * PagePositioning.Horizontal / 2
            Dim y As Single = area.Top + (area.Height - size.Height) * PagePositioning.Vertical / 2
            If turned Then
                e.Graphics.TranslateTransform(x + size.Width, y)
                e.Graphics.RotateTransform(90)
                e.Graphics.DrawImage(m_image, 0, 0, size.Height, size.Width)
            Else
                e.Graphics.DrawImage(m_image, x, y, size.Width, size.Height)
            End If
            m_nextPage += 1
            e.HasMorePages = m_nextPage < m_pageNumbers.Count
        End Sub

        Public Sub CloseDocument()
            If m_image IsNot Nothing Then m_image.Dispose()
            m_image = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CloseDocument()
            PrintDocument.Dispose()
        End Sub

    End Class

End Namespace
