' Observable Notification list whose adds and removals raise change events.
Imports System.Collections.ObjectModel

Public Class Notifications
    Inherits ObservableCollection(Of Notification)

End Class
