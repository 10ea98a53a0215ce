Imports System.IO

''' <summary>
''' Reads and writes the key=value lines of setting.cfg.
''' </summary>
Public Module CFGread

    ''' <summary>
    ''' The text after the first "=" on the line whose key matches, or Nothing when no line has it.
    ''' </summary>
    Public Function ReadCfgValue(ByVal key As String, ByVal path As String) As String
        For Each line As String In File.ReadAllLines(path)
            Dim parts As String() = line.Split(New Char() {"="c}, 2)
            If parts.Length = 2 AndAlso parts(0).Trim = key Then
                Return parts(1).Trim
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Rewrites the line whose key matches with the new value. The other lines stay as they are.
    ''' </summary>
    Public Sub WriteCfgValue(ByVal key As String, ByVal value As String, ByVal path As String)
        Dim lines As String() = File.ReadAllLines(path)
        For counter As Integer = 0 To lines.Length - 1
            If lines(counter).Split("="c)(0).Trim = key Then
                lines(counter) = key & "=" & value
            End If
        Next
        File.WriteAllLines(path, lines)
    End Sub

End Module
