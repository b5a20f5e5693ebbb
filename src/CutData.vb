''' <summary>
''' Value record for one cutting-data entry: material and material group numbers, axial and radial
''' engagement, speeds, feeds, tool diameter and remark, with coolant and cut type each held as a
''' number and as text.
''' </summary>
Public Structure CutData
    Public Nr As Integer
    Public MatNr As Integer
    Public MatGroup1Nr As Integer
    Public AxialDepth As Double
    Public RadialEngagement As Double
    Public SpindleSpeed As Double
    Public FeedRate As Double
    Public CuttingSpeed As Double
    Public FeedPerTooth As Double
    Public ToolDiameter As Double
    Public Remark As String
    Public Metric As Boolean
    Public CoolentTypeNr As Integer
    Public CoolentType As String
    Public DMC As String
    Public TypeOfCutNr As Integer
    Public TypeOfCut As String
End Structure
