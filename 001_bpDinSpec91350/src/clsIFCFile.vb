' Extracts the schema name from an IFC file by reading it line by line until the first FILE_SCHEMA
' header.
Imports System.IO

Class clsIFCFile

    ''' <summary>
    ''' Returns the text between FILE_SCHEMA((' and the next quote, so FILE_SCHEMA(('IFC4')) gives
    ''' IFC4. With no match the result stays IFC2X3, and with no closing quote the rest of the line
    ''' is returned.
    ''' </summary>
    Public Shared Function GetFileVersion(ByVal AFileName As String) As String
        Dim result = "IFC2X3"

        Using LStreamReader As New StreamReader(AFileName)
            Dim SearchFor As String = "FILE_SCHEMA(('"

            While Not LStreamReader.EndOfStream
                Dim SearchString As String
                SearchString = LStreamReader.ReadLine
                If SearchString.Contains(SearchFor) Then
                    Dim StartPos As Integer = SearchString.IndexOf(SearchFor)
                    If StartPos > -1 Then
                        result = ""
                        For i = StartPos + SearchFor.Length To SearchString.Length - 1
                            If SearchString(i) = "'" Then GoTo EndFunction
                            result = result & SearchString(i)
                        Next
                        GoTo EndFunction
                    Else
                        GoTo EndFunction
                    End If
                End If
            End While
        End Using
' Jumping here from inside the Using block still disposes the reader.
EndFunction:

        Return result
    End Function

End Class
