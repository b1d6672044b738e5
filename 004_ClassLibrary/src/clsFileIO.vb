''' <summary>
''' Writes text and bytes to files for clsWriteLog and clsWriteBytes. bOverWrite True starts the
''' file afresh; False appends to it, creating it when it is missing.
''' </summary>
Public Class clsFileIO

    Public Sub WriteToFile(ByVal sFile As String, ByVal sText As String, ByVal bOverWrite As Boolean)
        Try
            Using sw As New StreamWriter(sFile, Not bOverWrite)
                sw.Write(sText)
            End Using
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    Public Sub Write2Bin(ByVal sFile As String, ByVal aBytes As Byte(), ByVal bOverWrite As Boolean)
        Try
            Using fs As New FileStream(sFile, IIf(bOverWrite, FileMode.Create, FileMode.Append))
                fs.Write(aBytes, 0, aBytes.Length)
            End Using
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

End Class
