Imports System.Drawing

''' <summary>
''' Marks the class as serializable, so every private field below, including the image, is part of
''' the serialized state.
''' </summary>
<Serializable()>
Public Class SkyCodeInfo
    ''' <summary>
    ''' This is the only field with an initializer; the others stay Nothing until the full
    ''' constructor sets them.
    ''' </summary>
    Private _skyState As String = ""
    Private _Sc As String
    Private _Skj As String
    Private _SkyId As String
    Private _Skymc As String
    Private _Password As String
    Private _ChgDate As String
    Private _SkyPic As Image
    Private _Ms As String
    ''' <summary>
    ''' The parameter order differs from the field order: sMs comes before sSkyState, and the image
    ''' is never set here.
    ''' </summary>
    Public Sub New(ByVal sSc As String, sSkj As String, sSkyId As String,
                   sSkyMc As String, sPassword As String, sChgDate As String, sMs As String, sSkyState As String)
        _Sc = sSc
        _Skj = sSkj
        _SkyId = sSkyId
        _Skymc = sSkyMc
        _Password = sPassword
        _ChgDate = sChgDate
        _Ms = sMs
        _skyState = sSkyState
    End Sub
    ''' <summary>
    ''' Leaves the read-only values Sc, Skj, ChgDate, SkyPic and Ms as Nothing for good, since they
    ''' have no setters.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Property skyState As String
        Get
            Return _skyState
        End Get
        Set(value As String)
            _skyState = value
        End Set
    End Property
    ''' <summary>
    ''' Sc, Skj, ChgDate and Ms can only be given through the full constructor.
    ''' </summary>
    ReadOnly Property Sc As String
        Get
            Return _Sc
        End Get
    End Property
    ReadOnly Property Skj As String
        Get
            Return _Skj
        End Get
    End Property
    Public Property SkyId As String
        Get
            Return _SkyId
        End Get
        Set(value As String)
            _SkyId = value
        End Set
    End Property
    Public Property Skymc As String
        Get
            Return _Skymc
        End Get
        Set(value As String)
            _Skymc = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property
    ReadOnly Property ChgDate As String
        Get
            Return _ChgDate
        End Get
    End Property
    ReadOnly Property SkyPic As Image
        Get
            Return _SkyPic
        End Get
    End Property

    ReadOnly Property Ms As String
        Get
            Return _Ms
        End Get
    End Property
End Class
