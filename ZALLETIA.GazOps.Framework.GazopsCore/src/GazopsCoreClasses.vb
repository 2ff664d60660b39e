''' <summary>
''' Value types for map coordinates: a point holding an easting and a northing, and an axis-aligned
''' rectangle bounded by minimum and maximum X and Y. The rectangle can be built from, and written
''' back to, a comma-separated "minX,minY,maxX,maxY" string. It can also compute its intersection
''' with another rectangle. No validation is done anywhere, so a rectangle whose minimum exceeds its
''' maximum is accepted as given.
''' </summary>
Public Class GazopsPoint
    Private mdEasting As Double
    Private mdNorthing As Double

    Public Sub New()

    End Sub

    Public Sub New(ByVal east As Double, ByVal north As Double)
        mdEasting = east
        mdNorthing = north
    End Sub

    Public Property Easting() As Double
        Get
            Easting = mdEasting
        End Get
        Set(ByVal Value As Double)
            mdEasting = Value
        End Set
    End Property

    Public Property Northing() As Double
        Get
            Northing = mdNorthing
        End Get
        Set(ByVal Value As Double)
            mdNorthing = Value
        End Set
    End Property
End Class

Public Class GazopsEnvelope
    Private mMinX As Double
    Private mMinY As Double
    Private mMaxX As Double
    Private mMaxY As Double

    Public Property MinX() As Double
        Get
            MinX = mMinX
        End Get
        Set(ByVal Value As Double)
            mMinX = Value
        End Set
    End Property

    Public Property MinY() As Double
        Get
            MinY = mMinY
        End Get
        Set(ByVal Value As Double)
            mMinY = Value
        End Set
    End Property

    Public Property MaxX() As Double
        Get
            MaxX = mMaxX
        End Get
        Set(ByVal Value As Double)
            mMaxX = Value
        End Set
    End Property

    Public Property MaxY() As Double
        Get
            MaxY = mMaxY
        End Get
        Set(ByVal Value As Double)
            mMaxY = Value
        End Set
    End Property

    ''' <summary>
    ''' Expects at least four comma-separated numbers in the order minX, minY, maxX, maxY, each
    ''' converted with CDbl under the current culture. Fewer than four parts throws an index error,
    ''' and any parts after the fourth are ignored.
    ''' </summary>
    Public Sub New(ByVal stringForm As String)
        Dim sPart() As String
        sPart = Split(stringForm, ",")
        mMinX = CDbl(sPart(0))
        mMinY = CDbl(sPart(1))
        mMaxX = CDbl(sPart(2))
        mMaxY = CDbl(sPart(3))
    End Sub
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Writes the fields in the same order that New(String) reads them, so the text round-trips
    ''' under an unchanged culture; for example, 1, 2, 3, 4 gives "1,2,3,4".
    ''' </summary>
    Public Function CastToString() As String
        CastToString = CStr(mMinX) & "," & CStr(mMinY) & "," & CStr(mMaxX) & "," & CStr(mMaxY)
    End Function

    ''' <summary>
    ''' Returns Nothing only when the rectangles are separated on some axis. Shared edges count as
    ''' overlap: for example, Me.MaxX = orect.MinX yields a zero-width result.
    ''' </summary>
    Public Function OverlapRectangle(ByVal orect As GazopsEnvelope) As GazopsEnvelope
        'return the part of orect that is within this rectangle
        'null if not at all
        If Me.MaxX < orect.MinX Or Me.MaxY < orect.MinY Or Me.MinX > orect.MaxX Or Me.MinY > orect.MaxY Then
            OverlapRectangle = Nothing
            Exit Function
        End If
        ' Each axis takes the larger of the two minimums and the smaller of the two maximums, so
        ' 0,0,10,10 against 5,5,20,20 gives 5,5,10,10.
        Dim oNew As New GazopsEnvelope
        If Me.MinX >= orect.MinX Then
            oNew.MinX = Me.MinX
        Else
            oNew.MinX = orect.MinX
        End If
        If Me.MaxX <= orect.MaxX Then
            oNew.MaxX = Me.MaxX
        Else
            oNew.MaxX = orect.MaxX
        End If
        If Me.MinY >= orect.MinY Then
            oNew.MinY = Me.MinY
        Else
            oNew.MinY = orect.MinY
        End If
        If Me.MaxY <= orect.MaxY Then
            oNew.MaxY = Me.MaxY
        Else
            oNew.MaxY = orect.MaxY
        End If
        OverlapRectangle = oNew
    End Function
End Class
