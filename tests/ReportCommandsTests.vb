''' <summary>
''' Calls reportCommands' row, heading and data writers directly and compares the HTML they return.
''' </summary>
Public Class ReportCommandsTests

    <Fact>
    Public Sub ReportRowsGiveTheirMarkup()
        Assert.Equal("       <TR>" & vbCrLf & "  <TD bgcolor=#000000 width=500 class=head height=10>&emsp;Accounts</TD>" & vbCrLf & "</TR>" & vbCrLf,
                     reportCommands.fWriteReportLine("0", "Accounts", False))
        ' A category row's colour follows the third argument: True gives #76C175, False #FFFFCE
        ' and Nothing #C3F9C3, the same values AuditHost matches as Green, Yellow and LightGreen.
        Assert.Contains("<td bgcolor=#76C175 width=500 class=category>&emsp;&emsp;Guest</td>", reportCommands.fWriteReportLine("1", "Guest", True))
        Assert.Contains("<td bgcolor=#FFFFCE width=500 class=category>&emsp;&emsp;Guest</td>", reportCommands.fWriteReportLine("1", "Guest", False))
        Assert.Contains("<td bgcolor=#C3F9C3 width=500 class=category>&emsp;&emsp;Guest</td>", reportCommands.fWriteReportLine("1", "Guest", Nothing))
        ' A level of 2 writes nothing and returns Nothing.
        Assert.Null(reportCommands.fWriteReportLine("2", "Guest", True))
        Assert.Contains("<td colspan=2 bgcolor=#ffffff width=500 class=head>Audit</td>", reportCommands.fWriteHeading("Audit"))
        Assert.Contains("width=280 align=right class=category height=10>Length</TD>" & vbCrLf & "           <TD bgcolor=#cccccc width=320 class=result height=10>8</TD>",
                        reportCommands.fWriteData("Length", "8", "#cccccc"))
        ' closeLogFile returns the closing tags with no line end after </html>.
        Assert.Equal(" </table>" & vbCrLf & "</body>" & vbCrLf & "</html>", reportCommands.closeLogFile())
    End Sub

End Class
