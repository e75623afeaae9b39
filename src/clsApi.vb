Namespace Sincronizador
''' <summary>
''' Holds one record as four values fixed at construction, plus a result string that is assigned
''' separately.
''' </summary>
Public Class clsApi

    ''' <summary>
    ''' Nw_Activar is converted to Boolean, so 0 gives False and any other value gives True.
    ''' </summary>
    Public Sub New(ByVal Nw_Id As Long, ByVal Nw_Datos As String, ByVal Nw_Activar As Long, ByVal Nw_idBarra As Long)
        Id_Api = Nw_Id
        Datos = Nw_Datos
        ' Assigning a Long to this Boolean property compiles only with Option Strict Off; both 1
        ' and 5 become True.
        Activar = Nw_Activar
        IdBarra = Nw_idBarra
    End Sub


    ''' <summary>
    ''' Any Long is accepted here, including 0 and negative values, because neither the constructor
    ''' nor the setter checks it.
    ''' </summary>
    Private _Id_Api As Long
    Public Property Id_Api As Long
        Get
            Return _Id_Api
        End Get
        Set(ByVal value As Long)
            _Id_Api = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; a Nothing passed to the constructor stays Nothing.
    ''' </summary>
    Private _Datos As String
    Public Property Datos As String
        Get
            Return _Datos
        End Get
        Set(ByVal value As String)
            _Datos = value
        End Set
    End Property

    ''' <summary>
    ''' Only the flag survives, so the original number is lost: CLng(Activar) gives -1 for True and
    ''' 0 for False.
    ''' </summary>
    Private _Activar As Boolean
    Public Property Activar As Boolean
        Get
            Return _Activar
        End Get
        Set(ByVal value As Boolean)
            _Activar = value
        End Set
    End Property


    Private _IdBarra As Long
    Public Property IdBarra() As Long
        Get
            Return _IdBarra
        End Get
        Set(ByVal value As Long)
            _IdBarra = value
        End Set
    End Property



    ''' <summary>
    ''' Not set by the constructor; it stays Nothing until assigned.
    ''' </summary>
    Private _Resultado As String
    Public Property Resultado() As String
        Get
            Return _Resultado
        End Get
        Set(ByVal value As String)
            _Resultado = value
        End Set
    End Property
End Class
End Namespace
