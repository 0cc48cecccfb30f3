' Holds where the audio monitor takes its input from: the source type plus the details each kind
' of source needs. It raises PropertyChanged only when a property's value actually changes. The
' settings window reads and writes SourceType through its option buttons.
Imports System.ComponentModel

Namespace AudioMonitorCore5
Public Class AudioMonitorSource
  Implements INotifyPropertyChanged

  'CLASS LEVEL ERROR HANDLING VARIABLES

  'CLASS CONSTANTS
  Public Enum SourceTypeEnum
    LineIn
    RemoteTcp
    ''' <summary>
    ''' The settings window has option buttons only for LineIn and RemoteTcp, so this value and
    ''' StationPlayout are kept but cannot be chosen there.
    ''' </summary>
    ExternalMixerSource
    StationPlayout
  End Enum

  'CLASS ENUMERATIONS

  'CLASS EVENTS

  'CLASS VARIABLES AND OBJECTS
  Private _SourceType As SourceTypeEnum
  ''' <summary>
  ''' 0 is the first wave-in device in NAudio's numbering; the settings window also offers -1 for
  ''' the default device.
  ''' </summary>
  Private _LineInDeviceId As Integer = 0
  Private _RemoteTCPAddress As String = "MyOtherPc"
  Private _RemoteTCPPort As Integer = 6991
  Private _ExternalMixerSourceReference As String


  'CLASS INTERFACES
  Public Property SourceType As SourceTypeEnum
    Get
      Return _SourceType
    End Get
    Set(ByVal value As SourceTypeEnum)
      If Not _SourceType.Equals(value) Then
        _SourceType = value
        ' The literal names must match the property names exactly, or bound views will not
        ' refresh.
        NotifyPropertyChanged("SourceType")
      End If
    End Set
  End Property

  Public Property LineInDeviceId As Integer
    Get
      Return _LineInDeviceId
    End Get
    Set(ByVal value As Integer)
      If Not _LineInDeviceId.Equals(value) Then
        _LineInDeviceId = value
        NotifyPropertyChanged("LineInDeviceId")
      End If
    End Set
  End Property

  Public Property RemoteTcpAddress As String
    Get
      Return _RemoteTCPAddress
    End Get
    Set(ByVal value As String)
      ' For strings, an event is raised whenever the current value is Nothing, even if the new
      ' value is also Nothing. Otherwise String.Equals compares the two values ordinally.
      If _RemoteTCPAddress Is Nothing OrElse Not _RemoteTCPAddress.Equals(value) Then
        _RemoteTCPAddress = value
        NotifyPropertyChanged("RemoteTcpAddress")
      End If
    End Set
  End Property

  Public Property RemoteTcpPort As Integer
    Get
      Return _RemoteTCPPort
    End Get
    Set(ByVal value As Integer)
      If Not _RemoteTCPPort.Equals(value) Then
        _RemoteTCPPort = value
        NotifyPropertyChanged("RemoteTcpPort")
      End If
    End Set
  End Property

  Public Property ExternalMixerSourceReference As String
    Get
      Return _ExternalMixerSourceReference
    End Get
    Set(ByVal value As String)
      If _ExternalMixerSourceReference Is Nothing OrElse Not _ExternalMixerSourceReference.Equals(value) Then
        _ExternalMixerSourceReference = value
        NotifyPropertyChanged("ExternalMixerSourceReference")
      End If
    End Set
  End Property


  'CLASS EVENT HANDLERS

  'CLASS METHODS
#Region "INotifyPropertyChanged Implementation"

  'Implementation of INotifyPropertyChanged interface
  Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

#End Region

  ''' <summary>
  ''' Protected Friend lets subclasses and other code in the assembly raise change events for a
  ''' property.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

End Class
End Namespace
