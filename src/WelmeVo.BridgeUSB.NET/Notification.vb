''' <summary>
''' Holds one notification's message, id, Fondo and title, and raises PropertyChanged with the
''' property's name whenever a setter gets a different value, so bound views refresh; assigning an
''' equal value raises nothing.
''' </summary>
Public Class Notification
    Implements System.ComponentModel.INotifyPropertyChanged

    Private m_message As String
    Public Property Message As String
        Get
            Return m_message
        End Get
        Set(value As String)
            ' VB's = treats Nothing and an empty string as equal, so switching between them raises
            ' no event.
            If m_message = value Then
                Exit Property
            Else
                m_message = value
                ' The name passed must match the property name exactly or bindings listening for
                ' it will not update.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Message"))
            End If
        End Set
    End Property

    Private m_id As Integer
    Public Property Id As Integer
        Get
            Return m_id
        End Get
        Set(value As Integer)
            If m_id = value Then
                Exit Property
            Else
                m_id = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Id"))
            End If
        End Set
    End Property


    Private m_fondo As String
    Public Property Fondo As String
        Get
            Return m_fondo
        End Get
        Set(value As String)
            If m_fondo = value Then
                Exit Property
            Else
                m_fondo = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Fondo"))
            End If
        End Set
    End Property

    Private m_title As String
    Public Property Title As String
        Get
            Return m_title
        End Get
        Set(value As String)
            If m_title = value Then
                Exit Property
            Else
                m_title = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Title"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' A plain event declaration, so RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
