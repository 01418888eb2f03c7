''' <summary>
''' One flag per permanent tooth in two-digit FDI numbering: quadrant 1-4, then position 1-8, so p36
''' is quadrant 3, position 6. Every flag starts False.
''' </summary>
Public Class Pieza

    ''' <summary>
    ''' In FDI numbering, quadrant 1 is upper right, and positions run from the central incisor (1)
    ''' to the third molar (8), so p18 is the upper right third molar.
    ''' </summary>
    Public Property p11 As Boolean
    Public Property p12 As Boolean
    Public Property p13 As Boolean
    Public Property p14 As Boolean
    Public Property p15 As Boolean
    Public Property p16 As Boolean
    Public Property p17 As Boolean
    Public Property p18 As Boolean
    ''' <summary>
    ''' Quadrant 2 is upper left.
    ''' </summary>
    Public Property p21 As Boolean
    Public Property p22 As Boolean
    Public Property p23 As Boolean
    Public Property p24 As Boolean
    Public Property p25 As Boolean
    Public Property p26 As Boolean
    Public Property p27 As Boolean
    Public Property p28 As Boolean
    ''' <summary>
    ''' Quadrant 3 is lower left, so p36 is its first molar.
    ''' </summary>
    Public Property p31 As Boolean
    Public Property p32 As Boolean
    Public Property p33 As Boolean
    Public Property p34 As Boolean
    Public Property p35 As Boolean
    Public Property p36 As Boolean
    Public Property p37 As Boolean
    Public Property p38 As Boolean
    ''' <summary>
    ''' Quadrant 4 is lower right; there are no flags for the primary-tooth quadrants 5 to 8.
    ''' </summary>
    Public Property p41 As Boolean
    Public Property p42 As Boolean
    Public Property p43 As Boolean
    Public Property p44 As Boolean
    Public Property p45 As Boolean
    Public Property p46 As Boolean
    Public Property p47 As Boolean
    Public Property p48 As Boolean

End Class
