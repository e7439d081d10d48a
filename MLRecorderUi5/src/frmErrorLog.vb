Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

''' <summary>
''' A log's messages in a window of their own, kept up to date while it is open.
''' </summary>
Public Class frmErrorLog

    Private WithEvents mMessages As ObservableCollection(Of String)

    ''' <summary>
    ''' Shows the messages of the collection and follows its changes.
    ''' </summary>
    Public Sub SetMessages(messages As ObservableCollection(Of String))
        mMessages = messages
        ListMessages()
    End Sub

    Private Sub ListMessages()
        lstMessages.BeginUpdate()
        lstMessages.Items.Clear()
        lstMessages.Items.AddRange(mMessages.ToArray)
        If lstMessages.Items.Count > 0 Then lstMessages.TopIndex = lstMessages.Items.Count - 1
        lstMessages.EndUpdate()
    End Sub

    ''' <summary>
    ''' The collection changes on the service's threads, so the list is refilled on the window's.
    ''' </summary>
    Private Sub mMessages_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles mMessages.CollectionChanged
        If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then
            Me.BeginInvoke(New MethodInvoker(AddressOf ListMessages))
        End If
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
