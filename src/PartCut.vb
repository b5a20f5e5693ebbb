''' <summary>
''' Fields-only value type describing one cutting part: its diameters, lengths, arc and per-axis
''' influence values, match settings, norm strings and flags. Its fields match PartHold one for one
''' in name, type and order, so values can be moved between the two field by field. As a Structure,
''' assigning it copies every field, so changing a copy leaves the source untouched. Its string
''' fields start as Nothing until set.
''' </summary>
Public Structure PartCut
    Public ID As Integer
    Public Descript As String
    Public Design As String
    Public DMC As Double
    Public DMNose As Double
    Public MID As String
    Public Length As Double
    Public DMConflict As Double
    Public DMMin As Double
    Public DMMax As Double
    Public MatchM1 As Integer
    Public MatchMMode1 As Integer
    Public MatchSize1 As Double
    Public CFreeArc As Double
    Public NeckDia As Double
    Public UseLength As Double
    Public ZNose As Double
    Public Sort As String
    Public CLength As Double
    Public CArc As Double
    Public CMainArc As Double
    Public CRadius As Double
    Public ArcInfluence As Double
    Public ArcInfluenceX As Double
    Public ArcInfluenceZ As Double
    Public XInfluence As Double
    Public YInfluence As Double
    Public ZInfluence As Double
    Public Sense As Integer
    Public UNr As Integer
    Public CWidth As Double
    Public ZConflict As Double
    Public ZMin As Double
    Public ZMax As Double
    Public ClassName As String
    Public MaskNr As Integer
    Public MasksSubNr As Integer
    Public Standard As Boolean
    Public NonMetric As Boolean
    Public DINNorm As String
    Public ISONorm As String
    Public SpinArc As Double
    Public SpinDir As Integer
    Public Clutch As Boolean
    Public Keyword As String
    Public AddOn As Boolean
    Public Coolent As Boolean
End Structure
