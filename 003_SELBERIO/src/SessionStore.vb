' Every session lives in one shared dictionary that each method locks before touching it, and a
' single process-wide timer removes entries past their expiry and raises the stored callback for
' each one. The module's calls move an entry through its life: CreateUninitializedItem adds it,
' Fetch reads it and may lock it, SetAndReleaseItemExclusive or ReleaseItemExclusive unlock it,
' and RemoveItem drops it. Each read or release pushes Expires forward by the item's Timeout in
' minutes. The sweeper skips locked entries, so a session is never ended while a request holds it.
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Keeps the sessions in this process, as the InProc mode does, and ends the ones that time out.
''' Mono's own InProc store never reports a time-out, and at any Abandon its session module turns
''' the expiry callback off (SetItemExpireCallback(Nothing)) for every session; Global.Session_End,
''' which saves the logs and settings, must run at both. web.config names this store
''' (sessionState mode="Custom"); Abandon still raises Session_End from the module itself.
''' </summary>
Public Class SessionStore
    Inherits SessionStateStoreProviderBase

    ''' <summary>
    ''' One session's state. Expires is the moment after which the sweeper may end it. LockId goes
    ''' up by one each time the lock is taken. Uninitialized marks an entry made by
    ''' CreateUninitializedItem until its first read.
    ''' </summary>
    Private Class Entry
        Public Data As SessionStateStoreData
        Public Expires As Date
        Public Locked As Boolean
        Public LockId As Integer
        Public LockDate As Date
        Public Uninitialized As Boolean
    End Class

    ' Each HttpApplication instance has its own module and store, so the sessions are shared.
    Private Shared ReadOnly Entries As New Dictionary(Of String, Entry)
    ''' <summary>
    ''' The last callback the module gave that was not Nothing; it stays in force across later calls
    ''' with Nothing.
    ''' </summary>
    Private Shared Expired As SessionStateItemExpireCallback
    ''' <summary>
    ''' One timer for the whole process, started by the first Initialize.
    ''' </summary>
    Private Shared Sweeper As System.Threading.Timer

    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        MyBase.Initialize(name, config)
        ' The check runs under the lock, so stores that initialize at the same time start only one
        ' timer; it first fires after 15 s and then every 15 s.
        SyncLock Entries
            If Sweeper Is Nothing Then Sweeper = New System.Threading.Timer(AddressOf EndTimedOut, Nothing, 15000, 15000)
        End SyncLock
    End Sub

    Public Overrides Function SetItemExpireCallback(ByVal expireCallback As SessionStateItemExpireCallback) As Boolean
        ' Nothing is ignored, so the callback stays set after an Abandon turns it off; True tells
        ' the module that expiry callbacks are supported.
        If expireCallback IsNot Nothing Then Expired = expireCallback
        Return True
    End Function

    ''' <summary>
    ''' Runs on a timer thread. With Timeout 20 and a last read at 10:00, Expires is 10:20, and the
    ''' first sweep after that, at the latest 10:20:15, ends the session.
    ''' </summary>
    Private Shared Sub EndTimedOut(ByVal state As Object)
        ' Collected first, because a Dictionary can't be changed while it is being enumerated.
        Dim ended As New List(Of KeyValuePair(Of String, Entry))
        SyncLock Entries
            For Each pair As KeyValuePair(Of String, Entry) In Entries
                ' A locked entry is left even when it is past Expires; releasing it sets a new
                ' Expires, so it is judged again later.
                If Not pair.Value.Locked AndAlso pair.Value.Expires < Date.Now Then ended.Add(pair)
            Next
            For Each pair As KeyValuePair(Of String, Entry) In ended
                Entries.Remove(pair.Key)
            Next
        End SyncLock
        ' The callbacks run after the lock is released, so a slow Session_End does not hold up
        ' requests that need the store.
        For Each pair As KeyValuePair(Of String, Entry) In ended
            Try
                If Expired IsNot Nothing Then Expired(pair.Key, pair.Value.Data)
            Catch ex As Exception
                ' A failing Session_End must not stop the process or the other sessions.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Shared body of GetItem and GetItemExclusive. The outputs are reset first, so each early
    ''' return reports no lock. An unknown or Nothing id gives Nothing with locked False. A locked
    ''' entry gives Nothing with locked True, the lock's age and its LockId.
    ''' </summary>
    Private Function Fetch(ByVal id As String, ByVal exclusive As Boolean, ByRef locked As Boolean, ByRef lockAge As TimeSpan, ByRef lockId As Object, ByRef actions As SessionStateActions) As SessionStateStoreData
        locked = False
        lockAge = TimeSpan.Zero
        lockId = Nothing
        actions = SessionStateActions.None
        SyncLock Entries
            Dim e As Entry = Nothing
            If id Is Nothing OrElse Not Entries.TryGetValue(id, e) Then Return Nothing
            If e.Locked Then
                locked = True
                lockAge = Date.Now - e.LockDate
                lockId = e.LockId
                Return Nothing
            End If
            ' Only an exclusive read takes the lock, and each take gets a new LockId: 0 becomes 1
            ' on the first.
            If exclusive Then
                e.Locked = True
                e.LockId += 1
                e.LockDate = Date.Now
            End If
            lockId = e.LockId
            ' InitializeItem is reported only on the first read after CreateUninitializedItem.
            If e.Uninitialized Then actions = SessionStateActions.InitializeItem
            e.Uninitialized = False
            ' Each successful read slides the expiry: with Timeout 20, a read at 10:05 gives
            ' 10:25.
            e.Expires = Date.Now.AddMinutes(e.Data.Timeout)
            Return e.Data
        End SyncLock
    End Function

    Public Overrides Function GetItem(ByVal context As HttpContext, ByVal id As String, ByRef locked As Boolean, ByRef lockAge As TimeSpan, ByRef lockId As Object, ByRef actions As SessionStateActions) As SessionStateStoreData
        Return Fetch(id, False, locked, lockAge, lockId, actions)
    End Function

    Public Overrides Function GetItemExclusive(ByVal context As HttpContext, ByVal id As String, ByRef locked As Boolean, ByRef lockAge As TimeSpan, ByRef lockId As Object, ByRef actions As SessionStateActions) As SessionStateStoreData
        Return Fetch(id, True, locked, lockAge, lockId, actions)
    End Function

    Public Overrides Sub SetAndReleaseItemExclusive(ByVal context As HttpContext, ByVal id As String, ByVal item As SessionStateStoreData, ByVal lockId As Object, ByVal newItem As Boolean)
        SyncLock Entries
            Dim e As Entry = Nothing
            ' If the entry was swept away while the request ran, the saved item comes back as a
            ' new unlocked entry.
            If newItem OrElse Not Entries.TryGetValue(id, e) Then
                e = New Entry
                Entries(id) = e
            End If
            e.Data = item
            e.Locked = False
            e.Expires = Date.Now.AddMinutes(item.Timeout)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlocks without saving and restarts the timeout, so a long-held entry is not swept at once.
    ''' </summary>
    Public Overrides Sub ReleaseItemExclusive(ByVal context As HttpContext, ByVal id As String, ByVal lockId As Object)
        SyncLock Entries
            Dim e As Entry = Nothing
            If Entries.TryGetValue(id, e) Then
                e.Locked = False
                e.Expires = Date.Now.AddMinutes(e.Data.Timeout)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing an entry here never calls Expired; only the sweeper raises it from this store.
    ''' </summary>
    Public Overrides Sub RemoveItem(ByVal context As HttpContext, ByVal id As String, ByVal lockId As Object, ByVal item As SessionStateStoreData)
        SyncLock Entries
            Entries.Remove(id)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Moves only Expires; the lock and the data stay as they are.
    ''' </summary>
    Public Overrides Sub ResetItemTimeout(ByVal context As HttpContext, ByVal id As String)
        SyncLock Entries
            Dim e As Entry = Nothing
            If Entries.TryGetValue(id, e) Then e.Expires = Date.Now.AddMinutes(e.Data.Timeout)
        End SyncLock
    End Sub

    Public Overrides Function CreateNewStoreData(ByVal context As HttpContext, ByVal timeout As Integer) As SessionStateStoreData
        Return New SessionStateStoreData(New SessionStateItemCollection, SessionStateUtility.GetSessionStaticObjects(context), timeout)
    End Function

    ''' <summary>
    ''' Replaces any entry with the same id; if the id is never read, the sweeper ends it after
    ''' timeout minutes.
    ''' </summary>
    Public Overrides Sub CreateUninitializedItem(ByVal context As HttpContext, ByVal id As String, ByVal timeout As Integer)
        SyncLock Entries
            Entries(id) = New Entry With {.Data = CreateNewStoreData(context, timeout), .Expires = Date.Now.AddMinutes(timeout), .Uninitialized = True}
        End SyncLock
    End Sub

    ''' <summary>
    ''' There is nothing to do per request or on disposal, because the state lives in the shared
    ''' dictionary and timer, which outlive each store instance.
    ''' </summary>
    Public Overrides Sub InitializeRequest(ByVal context As HttpContext)
    End Sub

    Public Overrides Sub EndRequest(ByVal context As HttpContext)
    End Sub

    Public Overrides Sub Dispose()
    End Sub
End Class
