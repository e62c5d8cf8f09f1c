''' <summary>
''' Holds shared drawing settings: zoom limits, which the constructor sets to 0.1 and 40 through
''' setZoomBounds, a text scale, topo point flags, inclinometer sizing options and a pan flag. The
''' fields are plain Friend values with no checks, so setZoomBounds accepts any minimum and maximum.
''' </summary>
Public Class classDisplayState

    Public Sub New()
        Me.setZoomBounds(0.1, 40)
    End Sub

    Friend maxZoomFactor As Double
    Friend minZoomFactor As Double ' 0.1

    'básicos
    Friend textscale As Double = 1 'escala de visibilidade de texto e dimensões
    Friend flagDrawTopoPoints As Boolean = True
    Friend flagDrawTopoPointsHT As Boolean = True

    'inclinometers stuff
    Friend currentDate As System.DateTime = New Date()
    Friend inclinometerDeltaAngle As Double = 0
    Friend fixedInclinometerScale As Boolean = True
    Friend fixedInclinometerSizeFactor As Double = 5
    Friend baseInclinometerSize = 2
    Friend inclinometerGraphPenWidth = 2

    'auxiliares
    Friend flag_onPan As Boolean = False

    Friend Sub setZoomBounds(ByVal _zmin As Double, ByVal _zmax As Double)
        Me.minZoomFactor = _zmin
        Me.maxZoomFactor = _zmax
    End Sub

End Class
