' Wraps two keyed collections on the modem engine: message parts in _readMessageParts and whole
' inbox messages in _inboxMessages, each under its ID as a string. Both add methods discard
' exceptions silently. Clearing, counting, removing and fetching log failures through the engine's
' Logger and then return normally.
Namespace MessageQueue

    Friend Class MessageQueueAdapter
        Private myQueueSMS As garmeLin.SMS
        Private myGsm As SerialDevice.SerialModem


        Friend Sub New(ByRef pGsm As garmeLin.SMS)
            myQueueSMS = pGsm
            myGsm = myQueueSMS.Engine
        End Sub

        Friend Sub AddQueuedMessage(ByVal ID As Integer, ByVal MessageID As Integer, ByVal Number As String, ByVal Message As String, ByVal SetDate As Date, ByVal TimeStampRFC As String, ByVal TimeZone As Integer, ByVal Smsc As String, ByVal ReferenceNumber As Integer, ByVal TotalParts As Integer, ByVal SequenceNumber As Integer)
            Dim record As New MessageRecords.MessageRecord(ID, MessageID, Number, Message, SetDate, TimeStampRFC, TimeZone, Smsc, ReferenceNumber, TotalParts, SequenceNumber)

            Try
                ' The key is ID.ToString, so a second record with the same ID raises an exception
                ' that the empty Catch discards, and the first record stays.
                myGsm._readMessageParts.Add(record, ID.ToString)

                record = Nothing
            Catch ex As System.Exception
            End Try
        End Sub

        Friend Sub AddMessage(ByVal ID As Integer, ByVal Number As String, ByVal Smsc As String, ByVal Text As String, ByVal StoreTime As Date, ByVal TimeStampRFC As String, ByVal TimeZone As Integer)
            Try
                Dim inboxMessage As New garmeLin.Message(myQueueSMS, ID, Number, Text, StoreTime, TimeStampRFC, TimeZone, Smsc)
                myGsm._inboxMessages.Add(inboxMessage, ID.ToString)
                If inboxMessage IsNot Nothing Then
                    inboxMessage = Nothing
                End If
            Catch ex As System.Exception
            End Try
        End Sub

        Friend Sub ClearQueue()
            Try
                myGsm._readMessageParts.Clear()
            Catch ex As System.Exception
                myGsm.Logger.WriteTimestampedLine("Gsm_SendPinCode: " & ex.Message, System.DateTime.Now)
            End Try
        End Sub

		Friend Function GetQueueCount() As Long
			Try
				' If Count fails, the error is logged and the function returns its default 0.
				Return myGsm._readMessageParts.Count
			Catch ex As System.Exception
				myGsm.Logger.WriteTimestampedLine("Gsm_SendPinCode: " & ex.Message, System.DateTime.Now)
			End Try
		End Function

		Friend Sub RemoveItem(ByVal ID As Integer)
			Try
				' Removing an ID that is not present is logged, not thrown.
				myGsm._readMessageParts.Remove(ID.ToString)
			Catch ex As System.Exception
				myGsm.Logger.WriteTimestampedLine("Gsm_SendPinCode: " & ex.Message, System.DateTime.Now)
			End Try
		End Sub

		Friend Function GetQueuedMessage(ByVal ID As Integer) As MessageRecords.MessageRecord
			Dim record As MessageRecords.MessageRecord = Nothing
			Try
				' An unknown ID makes the lookup fail. The failure is logged and Nothing is
				' returned, so callers must check the result.
				record = CType(myGsm._readMessageParts(ID.ToString), MessageRecords.MessageRecord)
			Catch ex As System.Exception
                myGsm.Logger.WriteTimestampedLine("iD1SendQueue.GetRandomPincode: " & ex.Message, System.DateTime.Now)
			End Try
			Return record
		End Function

    End Class
End Namespace
