' Holds one flat record of exposure data covering the port, account, policy, step-policy and
' condition levels, with each value kept in a property. Most properties are tagged with an
' OEDAttributes column header. Numeric and date fields are nullable, so an absent value stays
' distinct from zero, and text fields use Nothing for absence. ToString turns the whole record
' into one comma-separated line. It reflects over every public instance property, reads each value
' and passes its text through CsvField, which quotes only values that would otherwise break the
' row. CsvField is Friend and Shared, so other code in the same assembly can quote a single value
' the same way.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.Reflection

''' <summary>
''' Class of account, containing all fields as specification;
''' </summary>
Public Class Account


    '============================================================
    'Info Group - Port information 
    '============================================================
    <OEDAttributes(CSVHead:="PortNumber")>
    Public Property PortNumber As Integer?
    ''' <summary>
    ''' PortName and PortNotes start as Nothing, which is also their default, so an unset port text
    ''' field is written by ToString as an empty field. Each CSVHead value in this class matches the
    ''' name of the property it tags.
    ''' </summary>
    <OEDAttributes(CSVHead:="PortName")>
    Public Property PortName As String = Nothing
    <OEDAttributes(CSVHead:="PortNotes")>
    Public Property PortNotes As String = Nothing

    '============================================================
    'Info Group - Account information 
    '============================================================
    <OEDAttributes(CSVHead:="AccNumber")>
    Public Property AccNumber As String
    ''' <summary>
    ''' The account identity fields are plain strings with no initializer. An unset one stays
    ''' Nothing, and ToString writes it as an empty field rather than failing on it.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccName")>
    Public Property AccName As String
    <OEDAttributes(CSVHead:="AccGroup")>
    Public Property AccGroup As String
    <OEDAttributes(CSVHead:="AccStatus")>
    Public Property AccStatus As String
    <OEDAttributes(CSVHead:="ExpiringAccNumber")>
    Public Property ExpiringAccNumber As String
    <OEDAttributes(CSVHead:="CedantName")>
    Public Property CedantName As String
    <OEDAttributes(CSVHead:="AccCurrency")>
    Public Property AccCurrency As String


    ''' <summary>
    ''' The five user-defined account fields and FlexiAccZZZ are carried as free text. Nothing in
    ''' this class checks, trims or parses them, so any commas, quotes or line breaks they hold are
    ''' left for CsvField to quote when the row is written.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccUserDef1")>
    Public Property AccUserDef1 As String
    <OEDAttributes(CSVHead:="AccUserDef2")>
    Public Property AccUserDef2 As String
    <OEDAttributes(CSVHead:="AccUserDef3")>
    Public Property AccUserDef3 As String
    <OEDAttributes(CSVHead:="AccUserDef4")>
    Public Property AccUserDef4 As String
    <OEDAttributes(CSVHead:="AccUserDef5")>
    Public Property AccUserDef5 As String
    <OEDAttributes(CSVHead:="FlexiAccZZZ")>
    Public Property FlexiAccZZZ As String

    '============================================================
    'Info Group - Account Step Level Information (There is no 
    'additional group level. The Account level will be the only 
    'level at which treaty functions operate)
    '============================================================
    <OEDAttributes(CSVHead:="AccPeril")>
    Public Property AccPeril As String

    ''' <summary>
    ''' Each deductible group from here on repeats one shape for a coverage slot (1 Building, 2
    ''' Other, 3 Contents, 4 BI, 5 PD, 6 All). The shape is an Integer? code, an Integer? type, and
    ''' Double? amounts for the deductible and its minimum and maximum. This class gives the integer
    ''' codes and types no meaning and keeps the numbers exactly as set.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccDedCode1Building")>
    Public Property AccDedCode1Building As Integer?
    <OEDAttributes(CSVHead:="AccDedType1Building")>
    Public Property AccDedType1Building As Integer?
    <OEDAttributes(CSVHead:="AccDed1Building")>
    Public Property AccDed1Building As Double?
    <OEDAttributes(CSVHead:="AccMinDed1Building")>
    Public Property AccMinDed1Building As Double?
    <OEDAttributes(CSVHead:="AccMaxDed1Building")>
    Public Property AccMaxDed1Building As Double?

    <OEDAttributes(CSVHead:="AccDedCode2Other")>
    Public Property AccDedCode2Other As Integer?
    <OEDAttributes(CSVHead:="AccDedType2Other")>
    Public Property AccDedType2Other As Integer?
    <OEDAttributes(CSVHead:="AccDed2Other")>
    Public Property AccDed2Other As Double?
    <OEDAttributes(CSVHead:="AccMinDed2Other")>
    Public Property AccMinDed2Other As Double?
    <OEDAttributes(CSVHead:="AccMaxDed2Other")>
    Public Property AccMaxDed2Other As Double?

    <OEDAttributes(CSVHead:="AccDedCode3Contents")>
    Public Property AccDedCode3Contents As Integer?
    <OEDAttributes(CSVHead:="AccDedType3Contents")>
    Public Property AccDedType3Contents As Integer?
    <OEDAttributes(CSVHead:="AccDed3Contents")>
    Public Property AccDed3Contents As Double?
    <OEDAttributes(CSVHead:="AccMinDed3Contents")>
    Public Property AccMinDed3Contents As Double?
    <OEDAttributes(CSVHead:="AccMaxDed3Contents")>
    Public Property AccMaxDed3Contents As Double?

    ''' <summary>
    ''' Slot 4 has the same five fields as the other slots. A maintainer adding a field to one slot
    ''' must add it to every slot and level, or the layouts stop matching.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccDedCode4BI")>
    Public Property AccDedCode4BI As Integer?
    <OEDAttributes(CSVHead:="AccDedType4BI")>
    Public Property AccDedType4BI As Integer?
    <OEDAttributes(CSVHead:="AccDed4BI")>
    Public Property AccDed4BI As Double?
    <OEDAttributes(CSVHead:="AccMinDed4BI")>
    Public Property AccMinDed4BI As Double?
    <OEDAttributes(CSVHead:="AccMaxDed4BI")>
    Public Property AccMaxDed4BI As Double?

    <OEDAttributes(CSVHead:="AccDedCode5PD")>
    Public Property AccDedCode5PD As Integer?
    <OEDAttributes(CSVHead:="AccDedType5PD")>
    Public Property AccDedType5PD As Integer?
    <OEDAttributes(CSVHead:="AccDed5PD")>
    Public Property AccDed5PD As Double?
    <OEDAttributes(CSVHead:="AccMinDed5PD")>
    Public Property AccMinDed5PD As Double?
    <OEDAttributes(CSVHead:="AccMaxDed5PD")>
    Public Property AccMaxDed5PD As Double?

    ''' <summary>
    ''' The slot 6 ("All") group is stored beside the per-coverage slots, not derived from them.
    ''' Setting AccDed6All does not change any of slots 1 to 5, and nothing here adds those slots up
    ''' into it.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccDedCode6All")>
    Public Property AccDedCode6All As Integer?
    <OEDAttributes(CSVHead:="AccDedType6All")>
    Public Property AccDedType6All As Integer?
    <OEDAttributes(CSVHead:="AccDed6All")>
    Public Property AccDed6All As Double?
    <OEDAttributes(CSVHead:="AccMinDed6All")>
    Public Property AccMinDed6All As Double?
    <OEDAttributes(CSVHead:="AccMaxDed6All")>
    Public Property AccMaxDed6All As Double?


    ''limit
    <OEDAttributes(CSVHead:="AccLimitCode1Building")>
    Public Property AccLimitCode1Building As Integer?
    ''' <summary>
    ''' The limit groups use the same six coverage slots as the deductibles but carry only a code, a
    ''' type and one amount each. There is no minimum or maximum limit field at any level.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccLimitType1Building")>
    Public Property AccLimitType1Building As Integer?
    <OEDAttributes(CSVHead:="AccLimit1Building")>
    Public Property AccLimit1Building As Double?


    <OEDAttributes(CSVHead:="AccLimitCode2Other")>
    Public Property AccLimitCode2Other As Integer?
    <OEDAttributes(CSVHead:="AccLimitType2Other")>
    Public Property AccLimitType2Other As Integer?
    <OEDAttributes(CSVHead:="AccLimit2Other")>
    Public Property AccLimit2Other As Double?

    <OEDAttributes(CSVHead:="AccLimitCode3Contents")>
    Public Property AccLimitCode3Contents As Integer?
    <OEDAttributes(CSVHead:="AccLimitType3Contents")>
    Public Property AccLimitType3Contents As Integer?
    <OEDAttributes(CSVHead:="AccLimit3Contents")>
    Public Property AccLimit3Contents As Double?

    <OEDAttributes(CSVHead:="AccLimitCode4BI")>
    Public Property AccLimitCode4BI As Integer?
    <OEDAttributes(CSVHead:="AccLimitType4BI")>
    Public Property AccLimitType4BI As Integer?
    <OEDAttributes(CSVHead:="AccLimit4BI")>
    Public Property AccLimit4BI As Double?


    <OEDAttributes(CSVHead:="AccLimitCode5PD")>
    Public Property AccLimitCode5PD As Integer?
    <OEDAttributes(CSVHead:="AccLimitType5PD")>
    Public Property AccLimitType5PD As Integer?
    <OEDAttributes(CSVHead:="AccLimit5PD")>
    Public Property AccLimit5PD As Double?

    ''' <summary>
    ''' Like the deductible slot 6, AccLimit6All is independent of the five per-coverage limits, and
    ''' no code here checks whether it exceeds or falls below them.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccLimitCode6All")>
    Public Property AccLimitCode6All As Integer?
    <OEDAttributes(CSVHead:="AccLimitType6All")>
    Public Property AccLimitType6All As Integer?
    <OEDAttributes(CSVHead:="AccLimit6All")>
    Public Property AccLimit6All As Double?

    '============================================================
    'Info Group - Policy Level Information (There is no additional 
    'group level. The Policy level will be the only level at which treaty
    ' functions operate)
    '============================================================
    <OEDAttributes(CSVHead:="PolNumber")>
    Public Property PolNumber As String
    ''' <summary>
    ''' The policy fields live in the same object as the account fields. One Account instance
    ''' therefore carries one policy's values alongside its account's values, and ToString writes
    ''' them all as a single flat row.
    ''' </summary>
    <OEDAttributes(CSVHead:="PolStatus")>
    Public Property PolStatus As String
    ''' <summary>
    ''' The inception and expiry dates are DateTime? values. ToString prints them with
    ''' DateTime.ToString under the current culture, so the date and time text follows the machine's
    ''' settings. A culture whose format contains a comma would get the field quoted by CsvField.
    ''' </summary>
    <OEDAttributes(CSVHead:="PolInceptionDate")>
    Public Property PolInceptionDate As DateTime?
    <OEDAttributes(CSVHead:="PolExpiryDate")>
    Public Property PolExpiryDate As DateTime?
    <OEDAttributes(CSVHead:="ProducerName")>
    Public Property ProducerName As String
    <OEDAttributes(CSVHead:="Underwriter")>
    Public Property Underwriter As String
    <OEDAttributes(CSVHead:="BranchName")>
    Public Property BranchName As String
    <OEDAttributes(CSVHead:="LOB")>
    Public Property LOB As String
    <OEDAttributes(CSVHead:="ExpiringPolNumber")>
    Public Property ExpiringPolNumber As String
    <OEDAttributes(CSVHead:="PolPerilsCovered")>
    Public Property PolPerilsCovered As String
    ''' <summary>
    ''' Gross premium, tax, brokerage and net premium are separate nullable amounts. Nothing here
    ''' derives PolNetPremium from the others, so it holds whatever value was set, even if it
    ''' disagrees with them.
    ''' </summary>
    <OEDAttributes(CSVHead:="PolGrossPremium")>
    Public Property PolGrossPremium As Double?
    <OEDAttributes(CSVHead:="PolTax")>
    Public Property PolTax As Double?
    <OEDAttributes(CSVHead:="PolBrokerage")>
    Public Property PolBrokerage As Double?
    <OEDAttributes(CSVHead:="PolNetPremium")>
    Public Property PolNetPremium As Double?
    ''' <summary>
    ''' The layer values are plain numbers. This class checks neither that LayerAttachment or
    ''' LayerLimit is non-negative nor that LayerParticipation lies in any range.
    ''' </summary>
    <OEDAttributes(CSVHead:="LayerNumber")>
    Public Property LayerNumber As Integer?
    <OEDAttributes(CSVHead:="LayerParticipation")>
    Public Property LayerParticipation As Double?
    <OEDAttributes(CSVHead:="LayerLimit")>
    Public Property LayerLimit As Double?
    <OEDAttributes(CSVHead:="LayerAttachment")>
    Public Property LayerAttachment As Double?
    <OEDAttributes(CSVHead:="HoursClause")>
    Public Property HoursClause As Integer?

    '===============Under account able to directly modify 
    <OEDAttributes(CSVHead:="PolPeril")>
    Public Property PolPeril As String
    ''' <summary>
    ''' The policy deductible and limit groups mirror the account ones field for field, with a Pol
    ''' prefix in place of Acc. This gives a second level of the same six coverage slots, each with
    ''' the same code, type and amount shape.
    ''' </summary>
    <OEDAttributes(CSVHead:="PolDedCode1Building")>
    Public Property PolDedCode1Building As Integer?
    <OEDAttributes(CSVHead:="PolDedType1Building")>
    Public Property PolDedType1Building As Integer?
    <OEDAttributes(CSVHead:="PolDed1Building")>
    Public Property PolDed1Building As Double?
    <OEDAttributes(CSVHead:="PolMinDed1Building")>
    Public Property PolMinDed1Building As Double?
    <OEDAttributes(CSVHead:="PolMaxDed1Building")>
    Public Property PolMaxDed1Building As Double?

    <OEDAttributes(CSVHead:="PolDedCode2Other")>
    Public Property PolDedCode2Other As Integer?
    <OEDAttributes(CSVHead:="PolDedType2Other")>
    Public Property PolDedType2Other As Integer?
    <OEDAttributes(CSVHead:="PolDed2Other")>
    Public Property PolDed2Other As Double?
    <OEDAttributes(CSVHead:="PolMinDed2Other")>
    Public Property PolMinDed2Other As Double?
    <OEDAttributes(CSVHead:="PolMaxDed2Other")>
    Public Property PolMaxDed2Other As Double?

    ''' <summary>
    ''' The policy Contents slot has the same five deductible fields as the other slots. As at
    ''' account level, minimum and maximum are stored side by side with no check that the minimum is
    ''' not above the maximum.
    ''' </summary>
    <OEDAttributes(CSVHead:="PolDedCode3Contents")>
    Public Property PolDedCode3Contents As Integer?
    <OEDAttributes(CSVHead:="PolDedType3Contents")>
    Public Property PolDedType3Contents As Integer?
    <OEDAttributes(CSVHead:="PolDed3Contents")>
    Public Property PolDed3Contents As Double?
    <OEDAttributes(CSVHead:="PolMinDed3Contents")>
    Public Property PolMinDed3Contents As Double?
    <OEDAttributes(CSVHead:="PolMaxDed3Contents")>
    Public Property PolMaxDed3Contents As Double?

    <OEDAttributes(CSVHead:="PolDedCode4BI")>
    Public Property PolDedCode4BI As Integer?
    <OEDAttributes(CSVHead:="PolDedType4BI")>
    Public Property PolDedType4BI As Integer?
    <OEDAttributes(CSVHead:="PolDed4BI")>
    Public Property PolDed4BI As Double?
    <OEDAttributes(CSVHead:="PolMinDed4BI")>
    Public Property PolMinDed4BI As Double?
    <OEDAttributes(CSVHead:="PolMaxDed4BI")>
    Public Property PolMaxDed4BI As Double?

    <OEDAttributes(CSVHead:="PolDedCode5PD")>
    Public Property PolDedCode5PD As Integer?
    <OEDAttributes(CSVHead:="PolDedType5PD")>
    Public Property PolDedType5PD As Integer?
    <OEDAttributes(CSVHead:="PolDed5PD")>
    Public Property PolDed5PD As Double?
    <OEDAttributes(CSVHead:="PolMinDed5PD")>
    Public Property PolMinDed5PD As Double?
    <OEDAttributes(CSVHead:="PolMaxDed5PD")>
    Public Property PolMaxDed5PD As Double?

    <OEDAttributes(CSVHead:="PolDedCode6All")>
    Public Property PolDedCode6All As Integer?
    <OEDAttributes(CSVHead:="PolDedType6All")>
    Public Property PolDedType6All As Integer?
    <OEDAttributes(CSVHead:="PolDed6All")>
    Public Property PolDed6All As Double?
    <OEDAttributes(CSVHead:="PolMinDed6All")>
    Public Property PolMinDed6All As Double?
    <OEDAttributes(CSVHead:="PolMaxDed6All")>
    Public Property PolMaxDed6All As Double?


    ''limit
    <OEDAttributes(CSVHead:="PolLimitCode1Building")>
    Public Property PolLimitCode1Building As Integer?
    ''' <summary>
    ''' The policy limit slots, like the account ones, have a code, a type and a single amount, with
    ''' no minimum or maximum.
    ''' </summary>
    <OEDAttributes(CSVHead:="PolLimitType1Building")>
    Public Property PolLimitType1Building As Integer?
    <OEDAttributes(CSVHead:="PolLimit1Building")>
    Public Property PolLimit1Building As Double?


    <OEDAttributes(CSVHead:="PolLimitCode2Other")>
    Public Property PolLimitCode2Other As Integer?
    <OEDAttributes(CSVHead:="PolLimitType2Other")>
    Public Property PolLimitType2Other As Integer?
    <OEDAttributes(CSVHead:="PolLimit2Other")>
    Public Property PolLimit2Other As Double?

    <OEDAttributes(CSVHead:="PolLimitCode3Contents")>
    Public Property PolLimitCode3Contents As Integer?
    <OEDAttributes(CSVHead:="PolLimitType3Contents")>
    Public Property PolLimitType3Contents As Integer?
    <OEDAttributes(CSVHead:="PolLimit3Contents")>
    Public Property PolLimit3Contents As Double?

    <OEDAttributes(CSVHead:="PolLimitCode4BI")>
    Public Property PolLimitCode4BI As Integer?
    <OEDAttributes(CSVHead:="PolLimitType4BI")>
    Public Property PolLimitType4BI As Integer?
    <OEDAttributes(CSVHead:="PolLimit4BI")>
    Public Property PolLimit4BI As Double?


    <OEDAttributes(CSVHead:="PolLimitCode5PD")>
    Public Property PolLimitCode5PD As Integer?
    <OEDAttributes(CSVHead:="PolLimitType5PD")>
    Public Property PolLimitType5PD As Integer?
    <OEDAttributes(CSVHead:="PolLimit5PD")>
    Public Property PolLimit5PD As Double?

    <OEDAttributes(CSVHead:="PolLimitCode6All")>
    Public Property PolLimitCode6All As Integer?
    <OEDAttributes(CSVHead:="PolLimitType6All")>
    Public Property PolLimitType6All As Integer?
    <OEDAttributes(CSVHead:="PolLimit6All")>
    Public Property PolLimit6All As Double?

    '============================================================
    'Info Group - Step Policy Information 
    '============================================================
    <OEDAttributes(CSVHead:="StepFunctionName")>
    Public Property StepFunctionName As String
    ''' <summary>
    ''' The step fields hold trigger ranges, deductibles, payout ranges and payout limits for
    ''' Building, for Contents, and for Building and Contents combined. Each Start and End is stored
    ''' separately, and nothing here enforces that a Start is not above its End.
    ''' </summary>
    <OEDAttributes(CSVHead:="StepTriggerType")>
    Public Property StepTriggerType As Integer?
    <OEDAttributes(CSVHead:="StepNumber")>
    Public Property StepNumber As Integer?
    ''' <summary>
    ''' PayOutType and TriggerType are bare Integer? codes with no enum behind them in this class,
    ''' so ToString writes them as numbers.
    ''' </summary>
    <OEDAttributes(CSVHead:="PayOutType")>
    Public Property PayOutType As Integer?
    <OEDAttributes(CSVHead:="TriggerType")>
    Public Property TriggerType As Integer?
    <OEDAttributes(CSVHead:="TriggerBuildingStart")>
    Public Property TriggerBuildingStart As Double?
    <OEDAttributes(CSVHead:="TriggerBuildingEnd")>
    Public Property TriggerBuildingEnd As Double?
    <OEDAttributes(CSVHead:="DeductibleBuilding")>
    Public Property DeductibleBuilding As Double?
    <OEDAttributes(CSVHead:="PayOutBuildingStart")>
    Public Property PayOutBuildingStart As Double?
    <OEDAttributes(CSVHead:="PayOutBuildingEnd")>
    Public Property PayOutBuildingEnd As Double?
    <OEDAttributes(CSVHead:="PayOutLimitBuilding")>
    Public Property PayOutLimitBuilding As Double?

    <OEDAttributes(CSVHead:="TriggerContentsStart")>
    Public Property TriggerContentsStart As Double?
    <OEDAttributes(CSVHead:="TriggerContentsEnd")>
    Public Property TriggerContentsEnd As Double?
    <OEDAttributes(CSVHead:="DeductibleContents")>
    Public Property DeductibleContents As Double?
    <OEDAttributes(CSVHead:="PayOutContentsStart")>
    Public Property PayOutContentsStart As Double?
    <OEDAttributes(CSVHead:="PayOutContentsEnd")>
    Public Property PayOutContentsEnd As Double?
    <OEDAttributes(CSVHead:="PayOutLimitContents")>
    Public Property PayOutLimitContents As Double?

    <OEDAttributes(CSVHead:="TriggerBuildingContentsStart")>
    Public Property TriggerBuildingContentsStart As Double?
    <OEDAttributes(CSVHead:="TriggerBuildingContentsEnd")>
    Public Property TriggerBuildingContentsEnd As Double?
    <OEDAttributes(CSVHead:="DeductibleBuildingContents")>
    Public Property DeductibleBuildingContents As Double?
    <OEDAttributes(CSVHead:="PayOutBuildingContentsStart")>
    Public Property PayOutBuildingContentsStart As Double?
    <OEDAttributes(CSVHead:="PayOutBuildingContentsEnd")>
    Public Property PayOutBuildingContentsEnd As Double?
    <OEDAttributes(CSVHead:="PayOutLimitBuildingContents")>
    Public Property PayOutLimitBuildingContents As Double?

    ''' <summary>
    ''' The extra expense, debris removal and scale factors and MinimumTIV are stored as given. No
    ''' code in this class multiplies, caps or defaults them, so an unset factor is Nothing and
    ''' prints empty, not 0 or 1.
    ''' </summary>
    <OEDAttributes(CSVHead:="ExtraExpenseFactor")>
    Public Property ExtraExpenseFactor As Double?
    <OEDAttributes(CSVHead:="ExtraExpenseLimit")>
    Public Property ExtraExpenseLimit As Double?
    <OEDAttributes(CSVHead:="DebrisRemovalFactor")>
    Public Property DebrisRemovalFactor As Double?
    <OEDAttributes(CSVHead:="MinimumTIV")>
    Public Property MinimumTIV As Double?
    <OEDAttributes(CSVHead:="ScaleFactor")>
    Public Property ScaleFactor As Double?

    ''' <summary>
    ''' IsLimitAtDamage is an Integer? rather than a Boolean, so ToString writes it as a number,
    ''' never as True or False.
    ''' </summary>
    <OEDAttributes(CSVHead:="IsLimitAtDamage")>
    Public Property IsLimitAtDamage As Integer?
    <OEDAttributes(CSVHead:="PolUserDef1")>
    Public Property PolUserDef1 As String
    <OEDAttributes(CSVHead:="PolUserDef2")>
    Public Property PolUserDef2 As String
    <OEDAttributes(CSVHead:="PolUserDef3")>
    Public Property PolUserDef3 As String
    <OEDAttributes(CSVHead:="PolUserDef4")>
    Public Property PolUserDef4 As String
    <OEDAttributes(CSVHead:="PolUserDef5")>
    Public Property PolUserDef5 As String
    ''' <summary>
    ''' FlexiPolZZZ, like FlexiAccZZZ, is one free-text field. Its name is used as it stands for
    ''' both the property and the CSVHead.
    ''' </summary>
    <OEDAttributes(CSVHead:="FlexiPolZZZ")>
    Public Property FlexiPolZZZ As String

    '============================================================
    'Info Group - Condition Level ()
    '============================================================
    <OEDAttributes(CSVHead:="CondNumber")>
    Public Property CondNumber As Integer?
    ''' <summary>
    ''' The condition-level identity fields (number, name, priority and peril) are all Integer?
    ''' here. They are followed by the same six-slot deductible and limit groups as the account and
    ''' policy levels, with a Cond prefix.
    ''' </summary>
    <OEDAttributes(CSVHead:="CondName")>
    Public Property CondName As Integer?

    <OEDAttributes(CSVHead:="CondPriority")>
    Public Property CondPriority As Integer?
    <OEDAttributes(CSVHead:="CondPeril")>
    Public Property CondPeril As Integer?

    <OEDAttributes(CSVHead:="CondDedCode1Building")>
    Public Property CondDedCode1Building As Integer?
    <OEDAttributes(CSVHead:="CondDedType1Building")>
    Public Property CondDedType1Building As Integer?
    <OEDAttributes(CSVHead:="CondDed1Building")>
    Public Property CondDed1Building As Double?
    <OEDAttributes(CSVHead:="CondMinDed1Building")>
    Public Property CondMinDed1Building As Double?
    <OEDAttributes(CSVHead:="CondMaxDed1Building")>
    Public Property CondMaxDed1Building As Double?

    <OEDAttributes(CSVHead:="CondDedCode2Other")>
    Public Property CondDedCode2Other As Integer?
    <OEDAttributes(CSVHead:="CondDedType2Other")>
    Public Property CondDedType2Other As Integer?
    <OEDAttributes(CSVHead:="CondDed2Other")>
    Public Property CondDed2Other As Double?
    <OEDAttributes(CSVHead:="CondMinDed2Other")>
    Public Property CondMinDed2Other As Double?
    <OEDAttributes(CSVHead:="CondMaxDed2Other")>
    Public Property CondMaxDed2Other As Double?

    <OEDAttributes(CSVHead:="CondDedCode3Contents")>
    Public Property CondDedCode3Contents As Integer?
    <OEDAttributes(CSVHead:="CondDedType3Contents")>
    Public Property CondDedType3Contents As Integer?
    <OEDAttributes(CSVHead:="CondDed3Contents")>
    Public Property CondDed3Contents As Double?
    <OEDAttributes(CSVHead:="CondMinDed3Contents")>
    Public Property CondMinDed3Contents As Double?
    <OEDAttributes(CSVHead:="CondMaxDed3Contents")>
    Public Property CondMaxDed3Contents As Double?

    <OEDAttributes(CSVHead:="CondDedCode4BI")>
    Public Property CondDedCode4BI As Integer?
    <OEDAttributes(CSVHead:="CondDedType4BI")>
    Public Property CondDedType4BI As Integer?
    <OEDAttributes(CSVHead:="CondDed4BI")>
    Public Property CondDed4BI As Double?
    <OEDAttributes(CSVHead:="CondMinDed4BI")>
    Public Property CondMinDed4BI As Double?
    <OEDAttributes(CSVHead:="CondMaxDed4BI")>
    Public Property CondMaxDed4BI As Double?

    <OEDAttributes(CSVHead:="CondDedCode5PD")>
    Public Property CondDedCode5PD As Integer?
    <OEDAttributes(CSVHead:="CondDedType5PD")>
    Public Property CondDedType5PD As Integer?
    <OEDAttributes(CSVHead:="CondDed5PD")>
    Public Property CondDed5PD As Double?
    <OEDAttributes(CSVHead:="CondMinDed5PD")>
    Public Property CondMinDed5PD As Double?
    <OEDAttributes(CSVHead:="CondMaxDed5PD")>
    Public Property CondMaxDed5PD As Double?

    <OEDAttributes(CSVHead:="CondDedCode6All")>
    Public Property CondDedCode6All As Integer?
    <OEDAttributes(CSVHead:="CondDedType6All")>
    Public Property CondDedType6All As Integer?
    <OEDAttributes(CSVHead:="CondDed6All")>
    Public Property CondDed6All As Double?
    <OEDAttributes(CSVHead:="CondMinDed6All")>
    Public Property CondMinDed6All As Double?
    <OEDAttributes(CSVHead:="CondMaxDed6All")>
    Public Property CondMaxDed6All As Double?


    ''limit
    <OEDAttributes(CSVHead:="CondLimitCode1Building")>
    Public Property CondLimitCode1Building As Integer?
    ''' <summary>
    ''' The condition limit slots again carry only a code, a type and one amount, matching the
    ''' account and policy limit layout.
    ''' </summary>
    <OEDAttributes(CSVHead:="CondLimitType1Building")>
    Public Property CondLimitType1Building As Integer?
    <OEDAttributes(CSVHead:="CondLimit1Building")>
    Public Property CondLimit1Building As Double?


    <OEDAttributes(CSVHead:="CondLimitCode2Other")>
    Public Property CondLimitCode2Other As Integer?
    <OEDAttributes(CSVHead:="CondLimitType2Other")>
    Public Property CondLimitType2Other As Integer?
    <OEDAttributes(CSVHead:="CondLimit2Other")>
    Public Property CondLimit2Other As Double?

    <OEDAttributes(CSVHead:="CondLimitCode3Contents")>
    Public Property CondLimitCode3Contents As Integer?
    <OEDAttributes(CSVHead:="CondLimitType3Contents")>
    Public Property CondLimitType3Contents As Integer?
    <OEDAttributes(CSVHead:="CondLimit3Contents")>
    Public Property CondLimit3Contents As Double?

    <OEDAttributes(CSVHead:="CondLimitCode4BI")>
    Public Property CondLimitCode4BI As Integer?
    <OEDAttributes(CSVHead:="CondLimitType4BI")>
    Public Property CondLimitType4BI As Integer?
    <OEDAttributes(CSVHead:="CondLimit4BI")>
    Public Property CondLimit4BI As Double?


    <OEDAttributes(CSVHead:="CondLimitCode5PD")>
    Public Property CondLimitCode5PD As Integer?
    <OEDAttributes(CSVHead:="CondLimitType5PD")>
    Public Property CondLimitType5PD As Integer?
    <OEDAttributes(CSVHead:="CondLimit5PD")>
    Public Property CondLimit5PD As Double?

    <OEDAttributes(CSVHead:="CondLimitCode6All")>
    Public Property CondLimitCode6All As Integer?
    <OEDAttributes(CSVHead:="CondLimitType6All")>
    Public Property CondLimitType6All As Integer?
    <OEDAttributes(CSVHead:="CondLimit6All")>
    Public Property CondLimit6All As Double?

    ''' <summary>
    ''' CondClass, CondTag and OEDVersion carry no OEDAttributes tag, yet ToString still writes
    ''' them. This is because ToString lists every public instance property whether or not it has
    ''' the attribute, and any code that picks columns by attribute would see three fewer columns
    ''' than ToString writes.
    ''' </summary>
    Public Property CondClass As String = Nothing
    Public Property CondTag As String = Nothing
    Public Property OEDVersion As String = Nothing
    ''' <summary>
    ''' Builds one CSV data row with no header line and no trailing line break. Each public instance
    ''' property's value is read by reflection. Nothing becomes an empty field, and a nullable with
    ''' no value also reads as Nothing because it boxes to Nothing. Every other value's text goes
    ''' through CsvField. Column order is the order GetProperties returns, so a reader matching
    ''' columns by position depends on that order.
    ''' </summary>
    Public Overrides Function ToString() As String

        ' GetType gives the runtime type, so a class derived from Account would also have its own
        ' public properties written into the row. Reflection runs again on every call, because
        ' nothing is cached.
        Dim classType As Type = Me.[GetType]()
        ' The property array is copied into a list here, but that list is only read by the Select
        ' below and never changed.
        Dim propertyInfo As IList(Of PropertyInfo) = New List(Of PropertyInfo)(classType.GetProperties())
        ' GetValue is called twice per property, once for the Nothing test and once for the text.
        ' Both calls read the same auto-property value. ToList forces the query, so every field is
        ' formatted before the join starts.
        Dim list As List(Of String) = propertyInfo.
                                              [Select](Function(i) If((Not i.GetValue(Me) Is Nothing), CsvField(i.GetValue(Me).ToString()), "")).ToList()


        ' Values are joined as their ToString text under the current culture; a value holding a
        ' comma, quote or line break is wrapped in quotes with inner quotes doubled. For example,
        ' PortNumber 1 with PortName Nothing yields "1," followed by an empty field.
        ' AccDed1Building 0.5 prints as "0.5" under a dot-decimal culture and as a quoted "0,5"
        ' under a comma-decimal one.
        Return String.Join(",", list)

    End Function

    ''' <summary>
    ''' Quotes one field only when it needs it. The value must not be Nothing, because IndexOfAny is
    ''' called on it directly; ToString only passes in the text returned by a value's ToString. For
    ''' example, A,B comes back wrapped in quotes, and plain text comes back unchanged.
    ''' </summary>
    Friend Shared Function CsvField(value As String) As String
        ' A value containing none of the four characters is returned as is, so ordinary numbers
        ' and names are never quoted. A lone carriage return or line feed is enough to trigger
        ' quoting, which keeps multi-line notes inside one field.
        If value.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        ' Inner quotes are doubled before the value is wrapped. Tracing the value 12" (one
        ' trailing quote): Replace gives 12"" and wrapping gives "12""", which a CSV reader turns
        ' back into 12".
        Return """" & value.Replace("""", """""") & """"
    End Function
End Class
