' Shows a countdown to a licence expiry date as a bindable message: a one-second dispatcher timer
' recomputes Mensagem, whose setter raises PropertyChanged, and stops once the date has passed.
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class LicencaViewModel
    Implements INotifyPropertyChanged

    Private _dataExpira As DateTime
    Private _timer As DispatcherTimer
    Private _mensagem As String

    Public Property Mensagem As String
        Get
            Return _mensagem
        End Get
        Set(value As String)
            _mensagem = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Mensagem"))
        End Set
    End Property

    Public Sub New(dataExpira As DateTime)
        _dataExpira = dataExpira
        _timer = New DispatcherTimer With {
            .Interval = TimeSpan.FromSeconds(1)
        }
        AddHandler _timer.Tick, AddressOf AtualizarMensagem
        _timer.Start()
        ' Fills the message at once rather than waiting a second for the first tick; the handler
        ' ignores both arguments.
        AtualizarMensagem(Nothing, Nothing)
    End Sub

    Private Sub AtualizarMensagem(sender As Object, e As EventArgs)
        ' CInt rounds to the nearest whole number, so 0.4 days left gives 0 and the hh:mm:ss form,
        ' while 1.6 days shows as 2 days.
        Dim diasRestantes As Integer = CInt((_dataExpira - DateTime.Now).TotalDays)
        Dim segundosRestantes As Integer = CInt((_dataExpira - DateTime.Now).TotalSeconds)

        If segundosRestantes <= 0 Then
            Mensagem = "Your license has expired."
            ' No further ticks follow, so the expired message stays fixed.
            _timer.Stop()
        ElseIf diasRestantes <= 0 Then
            Dim tempoRestante As TimeSpan = TimeSpan.FromSeconds(segundosRestantes)
            Mensagem = $"Attention: Your license expires in {tempoRestante.Hours:D2}:{tempoRestante.Minutes:D2}:{tempoRestante.Seconds:D2}"
        Else
            Mensagem = $"Attention: Your license expires in {diasRestantes} days."
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
