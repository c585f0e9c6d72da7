' Stand-in for the BatchSep assembly's tray and packing option tables, which can't be had here.

''' <summary>
''' Option lists of vendor trays. TrayTypes, CapDiameters and SkirtHeights are indexed by the code
''' itself, so each entry sits at the position equal to its OptionValue. The other lists are
''' searched by OptionValue.
''' </summary>
Public Class TPSARTray
    Private Const SIEVE As Integer = 0
    Private Const BUBBLE_CAP As Integer = 1
    Private Const GLITSCH_BALLAST As Integer = 2
    Private Const KOCH_FLEXITRAY As Integer = 3
    Private Const NUTTER_FLOAT_VALVE As Integer = 4

    Private ReadOnly m_TrayTypes As ArrayList = TPSAROption.MakeList(
        SIEVE, "Sieve",
        BUBBLE_CAP, "Bubble Cap",
        GLITSCH_BALLAST, "Glitsch Ballast",
        KOCH_FLEXITRAY, "Koch Flexitray",
        NUTTER_FLOAT_VALVE, "Nutter Float Valve")
    Private ReadOnly m_CapDiameters As ArrayList = TPSAROption.MakeList(0, "3 in", 1, "4 in", 2, "6 in")
    Private ReadOnly m_SkirtHeights As ArrayList = TPSAROption.MakeList(0, "0.5 in", 1, "1.0 in", 2, "1.5 in")
    Private ReadOnly m_DeckThicknesses As ArrayList = TPSAROption.MakeList(1, "10 gauge", 2, "12 gauge", 3, "14 gauge")

    Public ReadOnly Property TrayTypes As ArrayList
        Get
            Return m_TrayTypes
        End Get
    End Property

    Public ReadOnly Property CapDiameters As ArrayList
        Get
            Return m_CapDiameters
        End Get
    End Property

    Public ReadOnly Property SkirtHeights As ArrayList
        Get
            Return m_SkirtHeights
        End Get
    End Property

    Public ReadOnly Property DeckThicknesses As ArrayList
        Get
            Return m_DeckThicknesses
        End Get
    End Property

    ' The lists below depend on the tray type; a type without such options gets an empty list.
    Public ReadOnly Property ValveTypes(ByVal trayType As Integer) As ArrayList
        Get
            Select Case trayType
                Case GLITSCH_BALLAST
                    Return TPSAROption.MakeList(1, "V-1", 2, "V-4")
                Case KOCH_FLEXITRAY
                    Return TPSAROption.MakeList(1, "Type A", 2, "Type T")
                Case NUTTER_FLOAT_VALVE
                    Return TPSAROption.MakeList(1, "BDH", 2, "BDP")
                Case Else
                    Return New ArrayList
            End Select
        End Get
    End Property

    Public ReadOnly Property ValveThicknesses(ByVal trayType As Integer) As ArrayList
        Get
            If trayType = GLITSCH_BALLAST Then
                Return TPSAROption.MakeList(1, "10 gauge", 2, "12 gauge", 3, "14 gauge")
            End If
            Return New ArrayList
        End Get
    End Property

    Public ReadOnly Property ValveMaterials(ByVal trayType As Integer) As ArrayList
        Get
            If trayType = GLITSCH_BALLAST Then
                Return TPSAROption.MakeList(1, "Carbon steel", 2, "Stainless steel 304", 3, "Stainless steel 316")
            End If
            Return New ArrayList
        End Get
    End Property

    Public ReadOnly Property ValveLifts(ByVal trayType As Integer) As ArrayList
        Get
            If trayType = NUTTER_FLOAT_VALVE Then
                Return TPSAROption.MakeList(1, "Standard lift", 2, "High lift")
            End If
            Return New ArrayList
        End Get
    End Property

    Public ReadOnly Property FloodCalcMethods(ByVal trayType As Integer) As ArrayList
        Get
            Select Case trayType
                Case SIEVE
                    Return TPSAROption.MakeList(1, "Fair", 2, "Kister-Haas")
                Case BUBBLE_CAP
                    Return TPSAROption.MakeList(1, "Fair", 2, "Bolles")
                Case GLITSCH_BALLAST
                    Return TPSAROption.MakeList(1, "Glitsch", 2, "Fair")
                Case Else
                    Return New ArrayList
            End Select
        End Get
    End Property

    Public ReadOnly Property EdgeTypes(ByVal trayType As Integer) As ArrayList
        Get
            If trayType = NUTTER_FLOAT_VALVE Then
                Return TPSAROption.MakeList(1, "Straight", 2, "Sloped")
            End If
            Return New ArrayList
        End Get
    End Property
End Class
