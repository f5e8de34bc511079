Imports System.IO
Imports CALVEREX.FirmwareProgrammer

Public Class RecordLoopTests
    ''' <summary>
    ''' Program streams the 9 records of the file; the target answers one code each, the second
    ''' data record with P (write failure), then the file's CRC. Each answer must land on its record.
    ''' </summary>
    <Fact>
    Public Sub EachSentRecordIsPairedWithItsAnswerInOrder()
        Ui.InProgram(Of RecordLoopTests)(NameOf(Pairing))
    End Sub

    Private Shared Sub Pairing()
        Ui.RunProgram(New String() {Path.Combine(Ui.DataFolder, "mc-5.00.60.hex")},
            Sub(f)
                Dim comm = Ui.ClosedPort(f)
                Dim crc As String = CType(Ui.GetField(f, "_hexfile"), IntelHexRecords.clsIntelHexFile).Crc
                Ui.SetField(f, "_programType", 0)   ' Program
                Ui.SetField(f, "_programState", 1)  ' Working

                ' The target stand-in: all answers at once (surplus answers wait for their
                ' records), then the CRC reply for the check that ends the run.
                Dim answered As Boolean = False
                Dim target As New Timer With {.Interval = 20}
                AddHandler target.Tick,
                    Sub()
                        If Not answered Then
                            Ui.CallMethod(f, "ReceiveByte", comm, New ELLARIO.Utility.EventArgs(Of String)("GPGGGG1GE"))
                            answered = True
                        Else
                            comm.IncomingString = "C" & vbCrLf & "CRC = " & crc & vbCrLf & ">"
                        End If
                    End Sub
                target.Start()
                Dim finished = CBool(Ui.CallMethod(f, "SendProgram_Send", f.lblProgram))
                target.Stop()

                Assert.True(finished)
                Assert.Equal(9, CInt(Ui.GetField(f, "_numPacketsReceived")))
                Assert.Equal(1, CInt(Ui.GetField(f, "_numProgrammingErrors")))
                Dim tally = Ui.GetField(f, "_programmingResponses")
                Assert.Equal(6, CInt(Ui.CallMethod(tally, "GetTally", "G")))
                Assert.Equal(1, CInt(Ui.CallMethod(tally, "GetTally", "P")))
                Assert.Contains("Record address range: 0010-0020", f.rtbOutput.Text)
                Assert.Contains("Program successful (CRC = " & crc & ")", f.rtbOutput.Text)
            End Sub)
    End Sub
End Class
