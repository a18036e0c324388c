''' <summary>
''' Classe dei saldi mensili
''' </summary>
Public Class ImportoMensile

#Region "Attributi"

    ''' <summary>
    ''' Backing fields start at zero or an empty string, so a new instance reads as no code, no
    ''' description and zero amounts until set.
    ''' </summary>
    Private _Codice As Integer = 0
    Private _Descrizione As String = String.Empty
    Private _Importo As Double = 0.0
    ''' <summary>
    ''' Holds a second amount kept beside Importo; this class never compares or combines the two.
    ''' </summary>
    Private _ImportoConfronta As Double = 0.0

#End Region

#Region " Proprietà "

    Property Codice() As Integer
        Get
            Return _Codice
        End Get
        Set(ByVal value As Integer)
            If (Not value = _Codice) Then
                _Codice = value
            End If
        End Set
    End Property

    Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            ' VB string equality treats Nothing as equal to an empty string, so assigning Nothing
            ' here keeps the description as String.Empty.
            If (Not value = _Descrizione) Then
                _Descrizione = value
            End If
        End Set
    End Property

    Public Property Importo() As Double
        Get
            Return _Importo
        End Get
        Set(ByVal value As Double)
            ' Double equality never matches NaN, so NaN is always stored, while -0.0 equals 0.0
            ' and is skipped.
            If (Not value = _Importo) Then
                _Importo = value
            End If
        End Set
    End Property

    Public Property ImportoConfronta() As Double
        Get
            Return _ImportoConfronta
        End Get
        Set(ByVal value As Double)
            If (Not value = _ImportoConfronta) Then
                _ImportoConfronta = value
            End If
        End Set
    End Property
#End Region

End Class
