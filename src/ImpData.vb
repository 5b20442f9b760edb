''' <summary>
''' Provides two queues that keep insertion order and also allow lookup and removal by key, plus two
''' small records that pair a Decal button with scan settings. Each queue keeps a dictionary from
''' key to a node in a doubly linked list. The dictionary lets ContainsKey and Remove find a node
''' without walking the list, while Head and Tail keep first-in, first-out order. EnQueue appends at
''' Tail, and DeQueue or Remove unlink a node and drop its dictionary entry, so the list and the
''' dictionary stay in step. QueueList uses the stored value itself as the key.
''' </summary>
Friend Class QueueDictionary(Of tKey, tData)
    ''' <summary>
    ''' Maps each key to its list node. Its count is the queue length, and every node reachable from
    ''' Head has an entry here.
    ''' </summary>
    Private ItemData As New Dictionary(Of tKey, QueueData)
    Private Head As QueueData
    Private Tail As QueueData

    Friend ReadOnly Property Count() As Integer
        Get
            Return ItemData.Count
        End Get
    End Property

    Friend Function ContainsKey(ByVal value As tKey) As Boolean
        Return ItemData.ContainsKey(value)
    End Function

    ''' <summary>
    ''' Returns the oldest value without removing it. On an empty queue it returns the default of
    ''' tData, which cannot be told apart from a stored default value.
    ''' </summary>
    Friend Function PeekValue() As tData
        If Head IsNot Nothing Then
            Return Head.Value
        End If
        Return Nothing
    End Function

    Friend Function PeekKey() As tKey
        If Head IsNot Nothing Then
            Return Head.Key
        End If
        Return Nothing
    End Function

    Friend Sub Clear()
        ItemData.Clear()
        Head = Nothing
        Tail = Nothing
    End Sub

    Friend Sub EnQueue(ByVal key As tKey, ByVal value As tData)
        ' A key that is already queued is ignored, so its first value and its place in line are
        ' kept. Enqueuing a, then b, then a again leaves the order a, b.
        If Not ItemData.ContainsKey(key) Then
            Dim qData As New QueueData
            qData.Key = key
            qData.Value = value

            qData.PrevItem = Tail
            qData.NextItem = Nothing
            If (Tail IsNot Nothing) Then
                Tail.NextItem = qData
            End If

            Tail = qData
            If Head Is Nothing Then
                Head = qData
            End If
            ItemData.Add(key, qData)
        End If
    End Sub

    Friend Function DeQueue() As tData
        ' Head is not checked, so calling this on an empty queue throws a NullReferenceException.
        ' Callers should test Count first.
        Dim retVal As tData = Head.Value
        ItemData.Remove(Head.Key)
        Head = Head.NextItem
        If Head IsNot Nothing Then
            ' Clearing the back link makes the new head read as first, so a later Remove on it
            ' moves Head rather than touching the dropped node.
            Head.PrevItem = Nothing
        Else
            Tail = Nothing
        End If
        Return retVal
    End Function

    Friend Sub Remove(ByVal key As tKey)
        If ItemData.ContainsKey(key) Then
            Dim qData As QueueData = ItemData.Item(key)
            ' A node with no previous item is the head, so Head moves forward past it. Likewise, a
            ' node with no next item is the tail, so Tail moves back.
            If qData.PrevItem IsNot Nothing Then
                qData.PrevItem.NextItem = qData.NextItem
            Else
                Head = qData.NextItem
            End If
            If qData.NextItem IsNot Nothing Then
                qData.NextItem.PrevItem = qData.PrevItem
            Else
                Tail = qData.PrevItem
            End If
            qData = Nothing
            ItemData.Remove(key)
        End If
    End Sub

    Private Class QueueData
        Friend NextItem As QueueData
        Friend PrevItem As QueueData
        Friend Value As tData
        Friend Key As tKey
    End Class
End Class
Friend Class QueueList(Of tData)
    ''' <summary>
    ''' Keyed by the value itself, so each value can be queued at most once, and tData needs
    ''' equality and hashing that suit the dictionary.
    ''' </summary>
    Private ItemData As New Dictionary(Of tData, QueueData)
    Private Head As QueueData
    Private Tail As QueueData

    Private Class QueueData
        Friend NextItem As QueueData
        Friend PrevItem As QueueData
        Friend Value As tData
    End Class

    Friend ReadOnly Property Count() As Integer
        Get
            Return ItemData.Count
        End Get

    End Property

    Friend Function Peek() As tData
        If Head IsNot Nothing Then
            Return Head.Value
        End If
        Return Nothing
    End Function

    Friend Sub Clear()
        ItemData.Clear()
        Head = Nothing
        Tail = Nothing
    End Sub

    Friend Sub EnQueue(ByVal value As tData)
        ' Failures are caught and traced when the error level is 1 or more, such as a Nothing
        ' value that the dictionary rejects. The caller sees no exception, and nothing is queued.
        Try
            If Not ItemData.ContainsKey(value) Then
                Dim qData As New QueueData
                qData.Value = value
                qData.PrevItem = Tail
                qData.NextItem = Nothing
                If (Tail IsNot Nothing) Then
                    Tail.NextItem = qData
                End If
                Tail = qData
                If Head Is Nothing Then
                    Head = qData
                End If
                ItemData.Add(value, qData)
            End If
        Catch ex As Exception
            Trace.WriteLineIf(impGlobals.impSettings.ErrorLevel >= 1, "Queuelist Enqueue - " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Friend Function DeQueue() As tData
        ' The same empty-queue rule applies as in QueueDictionary.DeQueue: with no Head this
        ' throws.
        Dim retVal As tData = Head.Value
        ItemData.Remove(Head.Value)
        Head = Head.NextItem
        If (Head IsNot Nothing) Then
            Head.PrevItem = Nothing
        Else
            Tail = Nothing
        End If
        Return retVal
    End Function

    Friend Sub Remove(ByVal value As tData)
        ' Values that are not queued are ignored, so removing twice is harmless.
        If ItemData.ContainsKey(value) Then
            Dim qData As QueueData = ItemData.Item(value)
            If qData.PrevItem IsNot Nothing Then
                qData.PrevItem.NextItem = qData.NextItem
            Else
                Head = qData.NextItem
            End If
            If qData.NextItem IsNot Nothing Then
                qData.NextItem.PrevItem = qData.PrevItem
            Else
                Tail = qData.PrevItem
            End If
            qData = Nothing
            ItemData.Remove(value)
        End If
    End Sub
End Class

''' <summary>
''' Groups a scan flag, a pack ID, an icon number and a pack flag with the Decal button wrapper they
''' belong to.
''' </summary>
Friend Structure StructPackScan
    Friend Scan As Boolean
    Friend PackID As Integer
    Friend Icon As Integer
    Friend isPack As Boolean
    Friend Ctrl As Decal.Adapter.Wrappers.ButtonWrapper
End Structure

''' <summary>
''' Groups a scan flag and an integer mask with a Decal button wrapper.
''' </summary>
Friend Structure StructTypeScan
    Friend Scan As Boolean
    Friend Mask As Integer
    Friend Ctrl As Decal.Adapter.Wrappers.ButtonWrapper
End Structure
