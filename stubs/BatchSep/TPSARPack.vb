' Stand-in for the BatchSep assembly's tray and packing option tables, which can't be had here.

''' <summary>
''' Data of one packing. A value the packing doesn't have holds RMISS.
''' </summary>
Public Class TPSARPackData
    Public Const RMISS As Double = 1.0E+35

    Public PackSize As Double = RMISS
    Public Factor As Double = RMISS
    Public SurfaceArea As Double = RMISS
    Public VoidFraction As Double = RMISS
    Public C1 As Double = RMISS
    Public C2 As Double = RMISS
    Public C3 As Double = RMISS
End Class

''' <summary>
''' Vendor packings. PackType, Vendor, Material and PackSize take the codes of the block; the names
''' follow each code (an unknown code gives an empty name), and PackData follows the four codes
''' together (a combination not in the table gives missing values only).
''' </summary>
Public Class TPSARPack
    Private Const RMISS As Double = TPSARPackData.RMISS

    Private Shared ReadOnly s_PackNames As ArrayList = TPSAROption.MakeList(1, "RALU-RING", 2, "SUPER-PAK", 3, "PALL")
    Private Shared ReadOnly s_VendorNames As ArrayList = TPSAROption.MakeList(1, "RASCHIG", 2, "GENERIC")
    Private Shared ReadOnly s_MaterialNames As ArrayList = TPSAROption.MakeList(1, "METAL", 2, "PLASTIC", 3, "CERAMIC")
    Private Shared ReadOnly s_SizeNames As ArrayList = TPSAROption.MakeList(1, "25-MM", 2, "50-MM", 3, "250Y")
    Private Shared ReadOnly s_PDropMethods As ArrayList = TPSAROption.MakeList(1, "Vendor", 2, "Stichlmair")

    ' Pack type, vendor, material, size; then pack size (m), packing factor (1/m), surface area
    ' (m2/m3), void fraction, Stichlmair constants C1, C2, C3.
    Private Shared ReadOnly s_Packings As Double()() = {
        New Double() {1, 1, 1, 1, 0.025, 135, 215, 0.96, RMISS, RMISS, RMISS},
        New Double() {1, 1, 1, 2, 0.05, 66, 105, 0.98, RMISS, RMISS, RMISS},
        New Double() {2, 1, 1, 3, RMISS, RMISS, 250, 0.98, RMISS, RMISS, RMISS},
        New Double() {3, 1, 1, 1, 0.025, 157, 215, 0.94, RMISS, RMISS, RMISS},
        New Double() {3, 2, 1, 1, 0.025, 157, 215, 0.94, 0.1, 0.9, 0.3},
        New Double() {3, 2, 2, 2, 0.05, 85, 111, 0.92, 0.15, RMISS, RMISS}}

    Public Property PackType As Integer
    Public Property Vendor As Integer
    Public Property Material As Integer
    Public Property PackSize As Integer

    Public ReadOnly Property PackName As String
        Get
            Return TextOf(s_PackNames, PackType)
        End Get
    End Property

    Public ReadOnly Property VendorName As String
        Get
            Return TextOf(s_VendorNames, Vendor)
        End Get
    End Property

    Public ReadOnly Property MaterialName As String
        Get
            Return TextOf(s_MaterialNames, Material)
        End Get
    End Property

    Public ReadOnly Property PackSizeName As String
        Get
            Return TextOf(s_SizeNames, PackSize)
        End Get
    End Property

    Public ReadOnly Property DisplayPDropMethods As ArrayList
        Get
            Return s_PDropMethods
        End Get
    End Property

    Public ReadOnly Property PackData As TPSARPackData
        Get
            Dim data As New TPSARPackData
            For Each row As Double() In s_Packings
                If row(0) = PackType And row(1) = Vendor And row(2) = Material And row(3) = PackSize Then
                    data.PackSize = row(4)
                    data.Factor = row(5)
                    data.SurfaceArea = row(6)
                    data.VoidFraction = row(7)
                    data.C1 = row(8)
                    data.C2 = row(9)
                    data.C3 = row(10)
                    Exit For
                End If
            Next
            Return data
        End Get
    End Property

    ' An unknown code gives an empty name, as the reporter shows an unknown option blank.
    Private Shared Function TextOf(ByVal list As ArrayList, ByVal code As Integer) As String
        For Each entry As TPSAROption In list
            If entry.OptionValue = code Then
                Return entry.DisplayText
            End If
        Next
        Return ""
    End Function
End Class
