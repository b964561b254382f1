''' <summary>
''' Collects log entries in the inherited CollectionBase list; Add wraps each type, title and
''' message in a new LogItem.
''' </summary>
Public Class LogItemCollection
    Inherits CollectionBase

    Public Sub New()
    End Sub

#Region "Add"

    Public Sub Add(ByVal Type As _log_type, ByVal Title As String, ByVal Message As String)
        With New LogItem
            .LogItemType = Type
            .Title = Title
            .Message = Message
            Me.List.Add(.Self)
        End With
    End Sub

#End Region

End Class
