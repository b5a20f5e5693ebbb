''' <summary>
''' Value record for one complete tool assembly. It holds the assembly's identity and tool type, and
''' its place on the machine and in the tool list. It also stores the assembly's geometry: lengths,
''' diameters, radii, arcs and shifts, plus arc influence summed per axis and overall. Further
''' fields cover coolant, teeth, weight, stock state and fifteen component slot strings. Unlike
''' PartCut and PartHold, its ID is a String, alongside a separate integer Nr. Because it is a
''' Structure, assigning it copies every field. A field of an element read through a List indexer
''' cannot be set directly; the element must be copied, changed and stored back. An unset MDate
''' holds the default Date value.
''' </summary>
Public Structure ToolAssembly
    Public ToolTypeID As String
    Public ToolTypeName As String
    Public ConfiguredDescription As String
    Public ID As String
    Public Nr As Integer
    Public Descript As String
    Public Design As String
    Public ClassesName As String
    Public TNumber As Integer
    Public MachNr As Integer
    Public Machine As String
    Public ToolStyle As String
    Public generateShape As Boolean
    Public Sense As Integer
    Public Sort As String
    Public CenterC As Boolean
    Public NonMetric As Boolean
    Public Length As Double
    Public Coolent As Boolean
    Public LColl As Double
    Public CRadius As Double
    Public DMC As Double
    Public X1 As Double
    Public Z1 As Double
    Public Dp As Double
    Public Width As Double
    Public CWidth As Double
    Public Pitch As Double
    Public sumarcinflX As Double
    Public sumarcinflY As Double
    Public sumarcinflZ As Double
    Public UserModelName As String
    Public UserModel As Boolean
    Public Transferred As Boolean
    Public Teeth As Integer
    Public ComponentSlot1 As String
    Public ComponentSlot2 As String
    Public ComponentSlot3 As String
    Public ComponentSlot4 As String
    Public ComponentSlot5 As String
    Public ComponentSlot6 As String
    Public ComponentSlot7 As String
    Public ComponentSlot8 As String
    Public ComponentSlot9 As String
    Public ComponentSlot10 As String
    Public ComponentSlot11 As String
    Public ComponentSlot12 As String
    Public ComponentSlot13 As String
    Public ComponentSlot14 As String
    Public ComponentSlot15 As String
    Public MaskNr As Integer
    Public ToolListRevolver As Integer
    Public ToolListD As Integer
    Public ToolListH As Integer
    Public CArc As Double
    Public CMainArc As Double
    Public RColl As Double
    Public CLength As Double
    Public CoolantType As Integer
    Public GaugeLength As Double
    Public DiameterA As Double
    Public LengthA As Double
    Public Variant1 As Double
    Public Variant2 As Double
    Public OldName As String
    Public ClassNr As Integer
    Public ToolListPos As Integer
    Public ToolListIdent As String
    Public ToolListNr As String
    Public CoolentTypeName As String
    Public Weight As Double
    Public CenterX As Double
    Public MSign As String
    Public ReplacedBy As String
    Public MDate As Date
    Public Orientation As Integer
    Public ToolShiftX As Double
    Public ToolShiftY As Double
    Public ToolShiftZ As Double
    Public SumArcInfluence As Double
    Public MachineTRelation As Boolean
    Public IsMonoBlockTool As Boolean
    Public Size As Double
    Public StockState As Integer
End Structure
