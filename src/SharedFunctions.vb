' Small helpers: minimum and maximum of a variable list of doubles, and a line writer that appends
' comma-separated values to a fixed text file.
Option Compare Text
Option Explicit On

Public Module SharedFunctions

    Function GetMinDbl(ByVal ParamArray vData() As Double) As Double
        Dim i As Integer
        ' With no arguments, or with every value at least 1e30, the sentinel itself is returned.
        GetMinDbl = 1.0E+30
        For i = LBound(vData) To UBound(vData)
            If GetMinDbl > vData(i) Then GetMinDbl = vData(i)
        Next i
    End Function

    Function GetMaxDbl(ByVal ParamArray vData() As Double) As Double
        Dim i As Integer
        ' Mirrors GetMinDbl, returning -1e30 when no value is larger.
        GetMaxDbl = -1.0E+30
        For i = LBound(vData) To UBound(vData)
            If GetMaxDbl < vData(i) Then GetMaxDbl = vData(i)
        Next i
    End Function

    Sub WriteTextLine(ByVal ParamArray vData() As Object)
        Dim myFile As System.IO.StreamWriter
        Dim strtemp As String
        Dim i As Integer
        ' AppendText creates the file if it is missing, and Finally closes it even if a conversion
        ' throws.
        myFile = System.IO.File.AppendText("C:\ABC.txt")
        Try
            ' Called with no arguments, it writes an empty line.
            If Not vData Is Nothing AndAlso UBound(vData) >= 0 Then
                strtemp = CStr(vData(0))
                For i = 1 To UBound(vData)
                    strtemp = strtemp + ",  " & CStr(vData(i))
                Next
                myFile.WriteLine(strtemp)
            Else
                myFile.WriteLine()
            End If
        Finally
            myFile.Close()
        End Try
    End Sub

End Module
