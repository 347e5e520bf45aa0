Imports System.IO
Imports System.Text

Class clsRevitFile

    ''' <summary>
    ''' Returns the year that the file's info text names after "Format: ", so "Format: 2021" gives
    ''' "2021"; Revit files keep that text in UTF-16. Without that marker it returns "".
    ''' </summary>
    Public Shared Function GetFileVersion(ByVal AFileName As String) As String
        Dim result = ""

        Using LStreamReader As New StreamReader(AFileName, Encoding.Unicode, False)
            Dim SearchFor As String = "Format: "

            While Not LStreamReader.EndOfStream
                Dim SearchString As String = LStreamReader.ReadLine
                Dim StartPos As Integer = SearchString.IndexOf(SearchFor)
                If StartPos > -1 Then
                    For i = StartPos + SearchFor.Length To SearchString.Length - 1
                        If Not Char.IsDigit(SearchString(i)) Then Exit For
                        result = result & SearchString(i)
                    Next
                    Exit While
                End If
            End While
        End Using

        Return result
    End Function

End Class
