''' <summary>
''' Builds HTML report fragments as plain strings for callers to concatenate. Category rows take a
''' colour from a tri-state flag. Heading and name/value rows take their text and colour directly.
''' closeLogFile supplies the closing table, body and html tags, so it belongs at the end of the
''' assembled output.
''' </summary>
Public Class reportCommands
    Public Shared Function fWriteReportLine(ByVal col1Type As String, ByVal col1Text As String, ByVal col1Armed As Nullable(Of Boolean))
        Dim armedColor As String = "#FFFFCE" 'Yellow
        ' False gives yellow, True gives green, and Nothing gives light green; Nothing fails this
        ' test, so it needs its own check below.
        If col1Armed = True Then
            armedColor = "#76C175" 'Green
        End If
        If col1Armed Is Nothing Then
            armedColor = "#C3F9C3" 'Light Green
        End If

        Dim cssClass As String = ""
        ' The string type is compared numerically, so "0" gives a head row and "1" an indented
        ' category row.
        If col1Type = 0 Then
            cssClass = "head"
        End If
        If col1Type = 1 Then
            cssClass = "category"
            col1Text = "&emsp;&emsp;" & col1Text
        End If

        ' A type other than 0 or 1 returns Nothing.
        Dim reportLine As String = Nothing
        If col1Type = 0 Then
            reportLine = "       <TR>" & vbCrLf & "  <TD bgcolor=#000000 width=500 class=" & cssClass & " height=10>&emsp;" & col1Text.ToString & "</TD>" & vbCrLf & "</TR>" & vbCrLf
        ElseIf col1Type = 1 Then
            reportLine = "<TR>" & vbCrLf & "    <TD>" & vbCrLf & "        <table BORDER=0 CELLSPACING=0 CELLPADDING=0>" & vbCrLf & "            <td bgcolor=" & armedColor & " width=500 class=" & cssClass & ">" & col1Text.ToString & "</td>" & vbCrLf & "        </table>" & vbCrLf & "    </TD>" & vbCrLf & "</TR>" & vbCrLf
        End If

        Return reportLine
    End Function
    Public Shared Function fWriteHeading(ByVal sHeading)
        Return "       <tr>" & vbCrLf & "           <td colspan=2 bgcolor=#ffffff width=500 class=head>" & sHeading.ToString & "</td>" & vbCrLf & "       </tr>" & vbCrLf
    End Function
    ''' <summary>
    ''' oColor goes straight into the unquoted bgcolor attribute.
    ''' </summary>
    Public Shared Function fWriteData(ByVal sName, ByVal sValue, ByVal oColor)
        Return "       <tr>" & vbCrLf & "           <TD bgcolor=#cccccc width=280 align=right class=category height=10>" & sName.ToString & "</TD>" & vbCrLf & "           <TD bgcolor=" & oColor.ToString & " width=320 class=result height=10>" & sValue.ToString & "</TD>" & vbCrLf & "       </tr>" & vbCrLf
    End Function
    Public Shared Function closeLogFile()
        Return " </table>" & vbCrLf & "</body>" & vbCrLf & "</html>"
    End Function

End Class
