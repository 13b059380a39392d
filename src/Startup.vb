Module Startup

    ''' <summary>
    ''' Prints each image file named on the command line; after "/pro" through ProPrintImage.
    ''' </summary>
    <STAThread()>
    Sub Main(ByVal args() As String)
        Dim printForm As New frmPrintIMAGE
        Dim pro As Boolean = args.Length > 0 AndAlso args(0) = "/pro"
        For Each imagePathName As String In args.Skip(If(pro, 1, 0))
            If pro Then printForm.ProPrintImage(imagePathName) Else printForm.StartPrintingImages(imagePathName)
        Next
    End Sub

End Module
