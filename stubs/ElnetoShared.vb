' Stand-in for the maker's shared library ElnetoShared: only the member the form calls.
Namespace ElnetoShared

    Public Class CYSUtil

        ''' <summary>
        ''' Replaces each character that a Windows file name can't hold with "_".
        ''' </summary>
        Public Shared Function YSUtil_MakeValidFileName(ByVal name As String) As String
            For Each invalidChar As Char In "\/:*?""<>|"
                name = name.Replace(invalidChar, "_"c)
            Next
            Return name
        End Function

    End Class

End Namespace
