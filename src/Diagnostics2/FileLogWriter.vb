' Appends log lines to text files that share one base path, and counts or trims the main file.
' SetFilePath makes the base path end in ".mdf". Each writer then adds its own suffix, so entries
' go to "<base>.mdf.def" and timestamped lines go to "<base>.mdf.derr". Each operation waits up to
' the engine's _lockTimeout for myLock. Failures inside the guarded block go to ReportError with a
' numeric code and are not rethrown. The level set through SetLevel gates both writers.
Imports System.Threading.Monitor

Namespace Diagnostics2
	Friend Class FileLogWriter
        Private myGsm As SerialDevice.SerialModem
		Private intLogLevel As Integer
		Private strFilename As String = ""
        Private myLock As New Collection 'Das zu synchronisierende Collection-Object

        Friend Sub New(ByRef pGsm As garmeLin.SMS)
            ' The engine supplies the lock timeout and the error reporter, so pGsm.Engine must be
            ' set before any other member runs.
            myGsm = pGsm.Engine
        End Sub

        Friend Function GetLevel() As Integer
            Return intLogLevel
        End Function

        Friend Sub SetLevel(ByVal Value As Integer)
            intLogLevel = Value
        End Sub

        Friend Function GetFilePath() As String
            Return strFilename
        End Function

        Friend Sub SetFilePath(ByVal pFilename As String)
            Dim tempName As String = strFilename
            ' myLock serves only as the lock object. The wait for it is bounded by
            ' _lockTimeout; after a timeout the body runs without it and nothing is released.
            Dim lockTaken As Boolean = Threading.Monitor.TryEnter(myLock, myGsm._lockTimeout)
            Try
                ' The suffix test is case-sensitive: "log" becomes "log.mdf", "log.MDF" becomes
                ' "log.MDF.mdf", and "log.mdf" is kept. A Nothing argument throws in EndsWith, and
                ' the Catch then restores the previous name.
                If pFilename.EndsWith(".mdf") = True Then
                    strFilename = pFilename
                Else
                    strFilename = pFilename & ".mdf"
                End If
            Catch ex As System.Exception
                strFilename = tempName
                myGsm.ReportError(9007, "cQueueSMS.QueueFileName: " & ex.Message, "cQueueSMS.QueueFileName: ", System.DateTime.Now)
            Finally
                If lockTaken Then Threading.Monitor.Exit(myLock)
            End Try
        End Sub

        Friend Function CountLines() As Long
            Dim lockTaken As Boolean = Threading.Monitor.TryEnter(myLock, myGsm._lockTimeout)
            Try
                ' Counts the lines of the ".def" file. If the file is missing or unreadable, the
                ' error is reported and the function returns its default 0.
                CountLines = System.IO.File.ReadAllLines(strFilename & ".def").GetUpperBound(0) + 1
            Catch ex As System.Exception
                myGsm.ReportError(9004, "cQueueSMS.CheckGSMQueue Fehler: " & ex.Message, "Queue konnte nicht gelesen werden", System.DateTime.Now)
            Finally
                If lockTaken Then Threading.Monitor.Exit(myLock)
            End Try
        End Function

        Friend Sub WriteLogEntry(ByVal ID As Long, ByVal Quote As String, ByVal StoreTime As Date)
            ' Only level ErrorLog or above writes, and whitespace-only quotes are dropped. A
            ' Nothing Quote throws at the Trim check, which is before the lock and outside the
            ' Try.
            If intLogLevel < garmeLin.LogType.ErrorLog Then Exit Sub

            If Quote.Trim.Length <= 0 Then Exit Sub
            Dim QuoteString As String = ""
            Dim lockTaken As Boolean = Threading.Monitor.TryEnter(myLock, myGsm._lockTimeout)
            ' Each entry is "timestamp,ID,text", with the seconds after a comma. CR is removed and
            ' LF becomes a space, so "a<CR><LF>b" is stored as "a b" and every entry stays on one
            ' line.
            Try
                'QuoteString erstellen
                QuoteString = StoreTime.ToString("dd.MM.yyyy HH:mm,ss") & "," & ID.ToString & "," & Quote.Replace(vbCr, "").Replace(vbLf, " ") & vbCrLf
                'Logzeile schreiben
                IO.File.AppendAllText(strFilename & ".def", QuoteString)
            Catch ex As System.Exception
                ' After a failed append the level becomes NoLog, and later calls are gated by that
                ' level until SetLevel changes it.
                intLogLevel = garmeLin.LogType.NoLog
                myGsm.ReportError(9005, "cQueueSMS.SendtoGSMQueue: " & ex.Message, "cQueueSMS.SendtoGSMQueue: ", System.DateTime.Now)
            Finally
                If lockTaken Then Threading.Monitor.Exit(myLock)
            End Try
        End Sub

        Friend Sub WriteTimestampedLine(ByVal Quote As String, ByVal StoreTime As Date)
            ' Needs level ErrorEventLog rather than ErrorLog. CR and LF are written as the literal
            ' text "Chr(13)" and "Chr(10)", so "a<CR><LF>b" becomes "aChr(13)Chr(10)b" on one line
            ' of the ".derr" file.
            If intLogLevel < garmeLin.LogType.ErrorEventLog Then Exit Sub

            If Quote.Trim.Length <= 0 Then Exit Sub
            Dim QuoteString As String = ""
            Dim lockTaken As Boolean = Threading.Monitor.TryEnter(myLock, myGsm._lockTimeout)
            Try
                'QuoteString erstellen
                QuoteString = StoreTime.ToString("dd.MM.yyyy HH:mm,ss") & "," & Quote.Replace(vbCr, "Chr(13)").Replace(vbLf, "Chr(10)") & vbCrLf
                'Logzeile schreiben
                IO.File.AppendAllText(strFilename & ".derr", QuoteString)
            Catch ex As System.Exception
                intLogLevel = garmeLin.LogType.NoLog
                myGsm.ReportError(9005, "cQueueSMS.SendToGSMErrorQueue: " & ex.Message, "cQueueSMS.SendToGSMErrorQueue: ", System.DateTime.Now)
            Finally
                If lockTaken Then Threading.Monitor.Exit(myLock)
            End Try
        End Sub

        Friend Function TrimLog(ByVal Lines As Integer) As Boolean
            Dim Counter As Integer
            Dim AllLines() As String
            Dim strFile As String = ""
            Dim strTemp As String = ""
            Dim lockTaken As Boolean = Threading.Monitor.TryEnter(myLock, myGsm._lockTimeout)

            TrimLog = False

            strFile = strFilename & ".def"
            Try
                'Sendqueue komplett auslesen, löschen

                If System.IO.File.Exists(strFile) Then
                    ' Lines = 0 empties the log by deleting the file and recreating it empty.
                    If Lines = 0 Then
                        'Kompletten Log löschen
                        System.IO.File.Delete(strFile)
                        ' und neu erstellen
                        System.IO.File.AppendAllText(strFile, "")

                    Else
                        AllLines = System.IO.File.ReadAllLines(strFile)

                        If AllLines.GetUpperBound(0) >= 0 Then
                            System.IO.File.Delete(strFile)

                            For Counter = 0 To AllLines.GetUpperBound(0)
                                ' Keeps each line whose index is at least the upper bound minus
                                ' Lines, which is Lines + 1 lines. With 10 lines (upper bound 9)
                                ' and Lines = 3, indices 6 to 9 remain. A Lines value at or above
                                ' the upper bound keeps every line.
                                If Counter >= (AllLines.GetUpperBound(0) - Lines) Then strTemp &= AllLines(Counter) & vbCrLf
                            Next
                            System.IO.File.AppendAllText(strFile, strTemp)
                        End If
                    End If
                End If
            Catch ex As System.Exception
                myGsm.ReportError(9006, "cQueueSMS.DelLines: " & ex.Message, "cQueueSMS.DelLines: ", System.DateTime.Now)
            Finally
                If lockTaken Then Threading.Monitor.Exit(myLock)
            End Try
        End Function

    End Class
End Namespace
