Imports System.Runtime.CompilerServices

Public Module SizeExtensions

    ''' <summary>
    ''' Byte count as text in the largest unit that keeps it at 1 or more, e.g. "12 KB" or "3 MB".
    ''' </summary>
    <Extension>
    Public Function ToPrettySize(bytes As Long, decimals As Integer) As String
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = bytes
        Dim unit = 0
        While Math.Abs(size) >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        Return Math.Round(size, decimals) & " " & units(unit)
    End Function

End Module
