''' <summary>
''' Declares two four-member direction enumerations; members take values 0 to 3 in order.
''' </summary>
Public Enum GuideDirections
    guideNorth
    guideSouth
    guideEast
    guideWest
End Enum

Public Enum RelayDirections
    rdPlusX
    rdMinusX
    rdPlusY
    rdMinusY
End Enum
