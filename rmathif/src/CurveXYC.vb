Imports rmathmc

''' <summary>
''' Common data set for curves or clouds of vectors { (x,y,c) } or { (x,y,c1,c2) }
''' x, y are either Cartesian or polar (azimut, R)
''' c can be a color, a size, an id or anything else
''' c2 can be a size or a shape (e.g. used for trajectograms, importations, cases...)
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Structure CurveXYC

    ''' <summary>Optional string identifier</summary>
    ''' <remarks></remarks>
    Public id As String

    ''' <summary>Array containing x coordinates</summary>
    ''' <remarks></remarks>
    Public x() As Double

    ''' <summary>Array containing y coordinates</summary>
    ''' <remarks></remarks>
    Public y() As Double

    ''' <summary>An optional array containing c coordinates</summary>
    ''' <remarks></remarks>
    Public c() As Double

    ''' <summary>An optional array containing c2 coordinates</summary>
    ''' <remarks></remarks>
    Public c2() As Double

    ''' <summary>Offset for subset indexation</summary>
    ''' <remarks></remarks>
    Public subSetID As Integer

    ''' <summary>
    ''' Delegates to the three-value Add with c set to 0.0, so c stays the same length as x and y.
    ''' c2 is not extended.
    ''' </summary>
    Public Sub Add(ByVal x As Double, ByVal y As Double)
        Me.Add(x, y, 0.0)
    End Sub

    ''' <summary>
    ''' Replaces the whole series rather than appending: the caller's arrays are stored by
    ''' reference, so later changes to them show up here. On a length mismatch it returns False and
    ''' leaves the existing data untouched. Any existing c2 is kept as it was.
    ''' </summary>
    Public Function Add(ByVal x() As Double, ByVal y() As Double, ByVal c() As Double) As Boolean
        Dim ok As Boolean = False
        If x.Length = y.Length AndAlso y.Length = c.Length Then
            ok = True
        End If
        If ok Then
            If Me.subSetID = 0 Then
                Me.subSetID = 0
            End If
            Me.x = x
            Me.y = y
            Me.c = c
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same as the three-array form, but all four lengths must match, and it also stores c2.
    ''' </summary>
    Public Function Add(ByVal x() As Double, ByVal y() As Double, ByVal c() As Double, ByVal c2() As Double) As Boolean
        Dim ok As Boolean = False
        If x.Length = y.Length AndAlso y.Length = c.Length AndAlso c.Length = c2.Length Then
            ok = True
        End If
        If ok Then
            If Me.subSetID = 0 Then
                Me.subSetID = 0
            End If
            Me.x = x
            Me.y = y
            Me.c = c
            Me.c2 = c2
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Whether the series is empty is judged only by x being Nothing; y and c are assumed to match
    ''' its length. ReDim Preserve reallocates and copies every array on each call, so appending n
    ''' points one by one costs quadratic time.
    ''' </summary>
    Public Sub Add(ByVal x As Double, ByVal y As Double, ByVal c As Double)
        Dim n As Integer
        If Me.x Is Nothing Then
            ReDim Preserve Me.x(0)
            ReDim Preserve Me.y(0)
            ReDim Preserve Me.c(0)
            Me.x(0) = x : Me.y(0) = y : Me.c(0) = c
            n = 1
            If Me.subSetID = 0 Then
                Me.subSetID = 0
            End If
        Else
            ' With 3 points, n is 3. ReDim Preserve x(3) gives length 4 because VB takes an upper
            ' bound, and the new point lands at index 3.
            n = Me.x.Length
            ReDim Preserve Me.x(n)
            ReDim Preserve Me.y(n)
            ReDim Preserve Me.c(n)
            Me.x(n) = x : Me.y(n) = y : Me.c(n) = c
        End If
    End Sub

    ''' <summary>
    ''' Grows c2 in step with x, y and c, so the four arrays keep a common length.
    ''' </summary>
    Public Sub Add(ByVal x As Double, ByVal y As Double, ByVal c1 As Double, ByVal c2 As Double)
        Dim n As Integer
        If Me.x Is Nothing Then
            ReDim Preserve Me.x(0)
            ReDim Preserve Me.y(0)
            ReDim Preserve Me.c(0)
            ReDim Preserve Me.c2(0)
            Me.x(0) = x : Me.y(0) = y : Me.c(0) = c1 : Me.c2(0) = c2
            n = 1
            If Me.subSetID = 0 Then
                Me.subSetID = 0
            End If
        Else
            n = Me.x.Length
            ReDim Preserve Me.x(n)
            ReDim Preserve Me.y(n)
            ReDim Preserve Me.c(n)
            ReDim Preserve Me.c2(n)
            Me.x(n) = x : Me.y(n) = y : Me.c(n) = c1 : Me.c2(n) = c2
        End If
    End Sub

    ''' <summary>
    ''' Makes independent copies of the source arrays. CopyTo fills new arrays of the source's
    ''' length, for example n = 5 gives ReDim x(4). The source must have x, y and c. If the source
    ''' has no c2, this series keeps whatever c2 it already had.
    ''' </summary>
    Public Sub CopyFrom(ByVal curve As CurveXYC)
        Dim n As Integer = curve.x.Length
        ReDim Me.x(n - 1)
        ReDim Me.y(n - 1)
        ReDim Me.c(n - 1)
        curve.x.CopyTo(Me.x, 0)
        curve.y.CopyTo(Me.y, 0)
        curve.c.CopyTo(Me.c, 0)
        If curve.c2 IsNot Nothing Then
            ReDim Me.c2(n - 1)
            curve.c2.CopyTo(Me.c2, 0)
        End If
        Me.subSetID = curve.subSetID
        Me.id = curve.id
    End Sub

    ''' <summary>
    ''' Because x becomes Nothing, the next single-point Add starts a fresh series at index 0. The
    ''' id and c2 fields are not reset.
    ''' </summary>
    Public Sub Clear()
        Me.x = Nothing
        Me.y = Nothing
        Me.c = Nothing
        Me.subSetID = 0
    End Sub

End Structure
