Imports System

<Serializable()> Public Class MapElement


    'holds the label
    Private mvarlabel As String = ""

    Public Property Label() As String
        Get
            ' get the value
            Label = mvarlabel
        End Get
        Set(ByVal Value As String)
            mvarlabel = Value
        End Set
    End Property

    'what is the target
    Private mvartarget As String = ""  'local copy

    Public Property Target() As String
        Get
            Target = mvartarget
        End Get
        Set(ByVal Value As String)
            mvartarget = Value
        End Set
    End Property

    'holds the url
    Private mvarurl As String = "" 'local copy

    Public Property URL() As String
        Get
            URL = mvarurl
        End Get
        Set(ByVal Value As String)
            mvarurl = Value
        End Set
    End Property

    'what shape type is
    Private mvarshapeType As String = ""  'local copy

    Public Property ShapeType() As String
        Get
            ShapeType = mvarshapeType
        End Get
        Set(ByVal Value As String)
            mvarshapeType = Value
        End Set
    End Property


    'coords are the shape
    Private mvarshapeCoords As String = "" 'local copy

    Public Property ShapeCoords() As String
        Get
            ShapeCoords = mvarshapeCoords
        End Get
        Set(ByVal Value As String)
            mvarshapeCoords = Value
        End Set
    End Property


    Private mvarselectedItemParam As String = "" 'local copy

    Public Property SelectedItemParam() As String
        Get
            SelectedItemParam = mvarselectedItemParam
        End Get
        Set(ByVal Value As String)
            mvarselectedItemParam = Value
        End Set
    End Property


    'What is the selected item index
    Private mvarselectedItemIndex As String = "" 'local copy

    Public Property SelectedItemIndex() As String
        Get
            SelectedItemIndex = mvarselectedItemIndex
        End Get
        Set(ByVal Value As String)
            mvarselectedItemIndex = Value
        End Set
    End Property


    'What are the label it is describing
    Private mvarselectedItemLabels As String = "" 'local copy

    Public Property SelectedItemLabels() As String
        Get
            SelectedItemLabels = mvarselectedItemLabels
        End Get
        Set(ByVal Value As String)
            mvarselectedItemLabels = Value
        End Set
    End Property


    'returns the highlight class
    Private mvarhighlightClass As String = "dwellHighlight" 'local copy

    Public Property HighlightClass() As String
        Get
            HighlightClass = mvarhighlightClass
        End Get
        Set(ByVal Value As String)
            mvarhighlightClass = Value
        End Set
    End Property


    'highlight path
    Private mvarhighlightPath As String = "" 'local copy

    Public Property HighlightPath() As String
        Get
            HighlightPath = mvarhighlightPath
        End Get
        Set(ByVal Value As String)
            mvarhighlightPath = Value
        End Set
    End Property

End Class
