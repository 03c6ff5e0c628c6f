Imports System
Imports System.Security.Permissions
''' <summary>
''' Serializable holder for fill and border settings; it only stores values, and nothing here
''' interprets the color strings or the thickness and style numbers. Because it inherits Loggable,
''' each construction reads the logging settings from the registry.
''' </summary>
<Serializable()> Public Class FillBorder
    Inherits Loggable


    'local variable(s) to hold property value(s)
    Private mvarFillColor As String  'local copy
    ''' <summary>
    ''' Neither constructor sets the two opacity strings, so they stay Nothing until their
    ''' properties are assigned.
    ''' </summary>
    Private mvarFillColorOpacity As String  'local copy
    ''' <summary>
    ''' Thickness and Style are plain integers passed through unchanged; any range is up to the code
    ''' that reads them.
    ''' </summary>
    Private mvarThickness As System.Int32  'local copy
    Private mvarStyle As System.Int32  'local copy
    Private mvarBorderColor As String  'local copy
    Private mvarBorderColorOpacity As String  'local copy
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Sets the four main values in one call. The opacities must still be set through their
    ''' properties, and the parameterless constructor leaves every field at its default (Nothing or
    ''' 0).
    ''' </summary>
    Public Sub New(ByVal fillColorIn As String, ByVal thicknessIn As Integer, ByVal styleIn As Integer, ByVal borderColorIn As String)
        MyBase.New()
        mvarFillColor = fillColorIn
        mvarThickness = thicknessIn
        mvarStyle = styleIn
        mvarBorderColor = borderColorIn
    End Sub


    Public Property FillColor() As String
        Get
            FillColor = mvarFillColor
        End Get
        Set(ByVal Value As String)
            mvarFillColor = Value
        End Set
    End Property


    Public Property Thickness() As System.Int32
        Get
            Thickness = mvarThickness
        End Get
        Set(ByVal Value As System.Int32)
            mvarThickness = Value
        End Set
    End Property


    Public Property Style() As System.Int32
        Get
            Style = mvarStyle
        End Get
        Set(ByVal Value As System.Int32)
            mvarStyle = Value
        End Set
    End Property


    Public Property BorderColor() As String
        Get
            BorderColor = mvarBorderColor
        End Get
        Set(ByVal Value As String)
            mvarBorderColor = Value
        End Set
    End Property


    Public Property FillColorOpacity() As String
        Get
            FillColorOpacity = mvarFillColorOpacity
        End Get
        Set(ByVal Value As String)
            mvarFillColorOpacity = Value
        End Set
    End Property

    Public Property BorderColorOpacity() As String
        Get
            BorderColorOpacity = mvarBorderColorOpacity
        End Get
        Set(ByVal Value As String)
            mvarBorderColorOpacity = Value
        End Set
    End Property

End Class
