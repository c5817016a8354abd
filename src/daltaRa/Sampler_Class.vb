Imports daltaRa.Common


''' <summary>
''' Defines common items of sampler class, which are used in following equipments.RS232 cytosampler and cobassampler
''' </summary>
Public Class Sampler_Class


    ''' <summary>
    ''' Holds any integer. No property in this class checks range or sign, so zero or negative
    ''' values are stored as given.
    ''' </summary>
    Private _XchangeCycles As Integer
    ''' <summary>
    ''' X axis movement backlash
    ''' </summary>
    Public Property XchangeCycles() As Integer
        Get
            Return _XchangeCycles
        End Get
        Set(ByVal value As Integer)
            _XchangeCycles = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance starts as Unkown (0), the enum default, until Status is set. Active has the
    ''' implicit value 2.
    ''' </summary>
    Private _Status As enumStatus
    ''' <summary>
    ''' status of the equipment
    ''' </summary>
    Public Property Status() As enumStatus
        Get
            Return _Status
        End Get
        Set(ByVal value As enumStatus)
            _Status = value
        End Set
    End Property

#Region "Axis Travels"


    ''' <summary>
    ''' The travel values are plain stored integers. Their summaries give different units per axis,
    ''' and nothing here converts between them.
    ''' </summary>
    Private _Xtravel As Integer
    ''' <summary>
    ''' Horizontal travel of x syinge in ul
    ''' </summary>
    Public Property Xtravel() As Integer
        Get
            Return _Xtravel
        End Get
        Set(ByVal value As Integer)
            _Xtravel = value
        End Set
    End Property


    Private _Ytravel As Integer
    ''' <summary>
    ''' horizontal travel of y in mm
    ''' </summary>
    Public Property Ytravel() As Integer
        Get
            Return _Ytravel
        End Get
        Set(ByVal value As Integer)
            _Ytravel = value
        End Set
    End Property


    Private _Ztravel As Integer
    ''' <summary>
    ''' Vertical travel of z axis in ul
    ''' </summary>
    Public Property Ztravel() As Integer
        Get
            Return _Ztravel
        End Get
        Set(ByVal value As Integer)
            _Ztravel = value
        End Set
    End Property

    Private _Ptravel As Integer
    ''' <summary>
    ''' Vertical travel of y axis in ul
    ''' </summary>
    Public Property Ptravel() As Integer
        Get
            Return _Ptravel
        End Get
        Set(ByVal value As Integer)
            _Ptravel = value
        End Set
    End Property


    Private _Ftravel As Integer
    ''' <summary>
    ''' vertical travel of fluid  axis in ul
    ''' </summary>
    Public Property Ftravel() As Integer
        Get
            Return _Ftravel
        End Get
        Set(ByVal value As Integer)
            _Ftravel = value
        End Set
    End Property

    Private _Rtravel As Integer
    ''' <summary>
    ''' travel of r axis in mm
    ''' </summary>
    Public Property Rtravel() As Integer
        Get
            Return _Rtravel
        End Get
        Set(ByVal value As Integer)
            _Rtravel = value
        End Set
    End Property

#End Region

#Region "enumStatus"
    ''' <summary>
    ''' sampler status enum
    ''' </summary>
    Enum enumStatus
        ''' <summary>
        ''' Unknown state
        ''' </summary>
        Unkown = 0
        ''' <summary>
        ''' Parked state
        ''' </summary>
        Parked = 1
        ''' <summary>
        ''' Active state
        ''' </summary>
        Active
    End Enum
#End Region

End Class
