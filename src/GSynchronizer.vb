' Issues per-key counter values. CreateCounter must run first: it makes sure a stored GCounter
' exists and registers the key in a shared lock table. GetNewCounterValue then locks that key's
' entry, increments and updates the counter, and returns -1 if the key is unregistered or any step
' fails.
Imports GBasic
Imports GDta

Friend Class GSynchronizer
    ' counter keys
    Private Shared _counterLocks As ConcurrentDictionary(Of String, String) = New ConcurrentDictionary(Of String, String)()

    Private Sub New()
    End Sub

    Public Shared Function CreateCounter(key As String, mdb As GMDB) As Boolean
        Dim result As Boolean = True

        If New GCounter().Find(New GBString(key), mdb) = False Then
            result = New GCounter(key, 0).AddNew(mdb, True)
        End If

        _counterLocks.TryAdd(key, key)

        Return result
    End Function

    Public Shared Function GetNewCounterValue(key As String, mdb As GMDB) As Integer
        Dim counterLock As String = Nothing
        If _counterLocks.TryGetValue(key, counterLock) = False OrElse counterLock Is Nothing Then
            Return -1
        End If

        ' Locking the stored instance rather than the key argument makes callers that pass equal
        ' but distinct strings still serialize the find, increment and update.
        SyncLock counterLock
            Dim counter As GCounter = New GCounter()
            Dim counterValue As Integer = -1
            Dim successful As Boolean = counter.Find(New GBString(key), mdb)
            If successful Then
                counter.CValue += 1
                successful = counter.Update(mdb, True)
            End If

            If successful Then
                counterValue = counter.CValue
            End If

            Return counterValue
        End SyncLock
    End Function

    Public Shared Function GetSerialNumberCounterKey(partner As GPartner) As String
        Return "HS2-SerialNumber-" & partner.CashDeskCompanyCode.Value & "-" & partner.CashDeskCode.Value
    End Function
End Class
