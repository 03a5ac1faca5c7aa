''' <summary>
''' Holds one location record as a flat set of public properties, each tagged through OEDAttributes
''' with a CSVHead name that nearly always equals the property name. Numeric fields are mostly
''' nullable, so an unset value stays distinct from zero. ToString walks every public property by
''' reflection and joins the values with commas. getFieldValue also uses reflection, to read one
''' property by name. ToDataRow copies a fixed subset into a caller-supplied DataRow with Spanish
''' column names, turning each unset nullable into DBNull, scaling fractional participation and
''' deductibles by 100, and filling several columns with constant zeros or DBNull.
''' </summary>
Public Class Location
#Region "Policy Structure"
    ''' <summary>
    ''' Integer?, Double? and Single? properties start as Nothing until assigned. ToDataRow relies
    ''' on HasValue for the columns it copies, so an unset field reaches the row as DBNull rather
    ''' than 0.
    ''' </summary>
    <OEDAttributes(CSVHead:="PortNumber")> Public Property PortNumber As Integer?
    ''' <summary>
    ''' Copied unchanged to the NUM_POLIZA column in ToDataRow. As a String it is written even when
    ''' Nothing, with no DBNull substitution.
    ''' </summary>
    <OEDAttributes(CSVHead:="AccNumber")> Public Property AccNumber As String
    ''' <summary>
    ''' Written to NUM_REGISTRO without a HasValue check. The boxed Nullable is passed straight to
    ''' the row, so an unset value becomes a null Object, not DBNull.Value.
    ''' </summary>
    <OEDAttributes(CSVHead:="LocNumber")> Public Property LocNumber As Integer?
    <OEDAttributes(CSVHead:="LocName")> Public Property LocName As String
    <OEDAttributes(CSVHead:="LocGroup")> Public Property LocGroup As String
    <OEDAttributes(CSVHead:="CorrelationGroup")> Public Property CorrelationGroup As Integer?
    <OEDAttributes(CSVHead:="IsPrimary")> Public Property IsPrimary As Integer?
    <OEDAttributes(CSVHead:="IsTenant")> Public Property IsTenant As Integer?
    <OEDAttributes(CSVHead:="BuildingID")> Public Property BuildingID As String
    <OEDAttributes(CSVHead:="CountryCode")> Public Property CountryCode As String
    <OEDAttributes(CSVHead:="LocInceptionDate")> Public Property LocInceptionDate As String
    <OEDAttributes(CSVHead:="LocExpiryDate")> Public Property LocExpiryDate As String
    <OEDAttributes(CSVHead:="PercentComplete")> Public Property PercentComplete As Double?
    <OEDAttributes(CSVHead:="CompletionDate")> Public Property CompletionDate As String
#End Region
#Region "Geography"
    ''' <summary>
    ''' Latitude and Longitude go to LATITUD and LONGITUD in ToDataRow, each guarded by HasValue, so
    ''' a missing coordinate becomes DBNull instead of 0.0.
    ''' </summary>
    <OEDAttributes(CSVHead:="Latitude")> Public Property Latitude As Double?
    <OEDAttributes(CSVHead:="Longitude")> Public Property Longitude As Double?
    <OEDAttributes(CSVHead:="StreetAddress")> Public Property StreetAddress As String
    ''' <summary>
    ''' ToDataRow replaces a Nothing or empty PostalCode with a fixed default code. Whitespace-only
    ''' text is kept as it is, because String.IsNullOrEmpty does not trim.
    ''' </summary>
    <OEDAttributes(CSVHead:="PostalCode")> Public Property PostalCode As String
    <OEDAttributes(CSVHead:="City")> Public Property City As String
    <OEDAttributes(CSVHead:="AreaCode")> Public Property AreaCode As String
    <OEDAttributes(CSVHead:="AreaName")> Public Property AreaName As String
    <OEDAttributes(CSVHead:="GeogSchemeXX")> Public Property GeogSchemeXX As String
    <OEDAttributes(CSVHead:="GeogNameXX")> Public Property GeogNameXX As String
    <OEDAttributes(CSVHead:="AddressMatch")> Public Property AddressMatch As Integer?
    <OEDAttributes(CSVHead:="GeocodeQuality")> Public Property GeocodeQuality As Single?
    <OEDAttributes(CSVHead:="Geocoder")> Public Property Geocoder As Single?
#End Region
#Region "Scheme Mapping"
    <OEDAttributes(CSVHead:="OrgOccupancyScheme")> Public Property OrgOccupancyScheme As String
    <OEDAttributes(CSVHead:="OrgOccupancyCode")> Public Property OrgOccupancyCode As String
    <OEDAttributes(CSVHead:="OrgConstructionScheme")> Public Property OrgConstructionScheme As String
    <OEDAttributes(CSVHead:="OrgConstructionCode")> Public Property OrgConstructionCode As String
    ''' <summary>
    ''' Copied to USO_INMUEBLE as the integer code itself; no mapping is applied on the way out.
    ''' </summary>
    <OEDAttributes(CSVHead:="OccupancyCode")> Public Property OccupancyCode As Integer?
    <OEDAttributes(CSVHead:="ConstructionCode")> Public Property ConstructionCode As Integer?
    <OEDAttributes(CSVHead:="YearBuilt")> Public Property YearBuilt As Integer?
    ''' <summary>
    ''' Feeds NUM_PISOS. It is separate from FlexiLocStory, which feeds the PISO column.
    ''' </summary>
    <OEDAttributes(CSVHead:="NumberOfStoreys")> Public Property NumberOfStoreys As Integer?
    <OEDAttributes(CSVHead:="NumberOfBuildings")> Public Property NumberOfBuildings As Integer?
    <OEDAttributes(CSVHead:="FloorArea")> Public Property FloorArea As Integer?
    <OEDAttributes(CSVHead:="FloorAreaUnit")> Public Property FloorAreaUnit As Integer?
#End Region
#Region "User Defined Fields"
    <OEDAttributes(CSVHead:="LocUserDef1")> Public Property LocUserDef1 As String
    <OEDAttributes(CSVHead:="LocUserDef2")> Public Property LocUserDef2 As String
    <OEDAttributes(CSVHead:="LocUserDef3")> Public Property LocUserDef3 As String
    <OEDAttributes(CSVHead:="LocUserDef4")> Public Property LocUserDef4 As String
    <OEDAttributes(CSVHead:="LocUserDef5")> Public Property LocUserDef5 As String
    <OEDAttributes(CSVHead:="FlexiLocZZZ")> Public Property FlexiLocZZZ As String
#End Region
#Region "Valuation"
    <OEDAttributes(CSVHead:="LocPerilsCovered")> Public Property LocPerilsCovered As String
    ''' <summary>
    ''' Unlike the other TIV fields this is a plain Double, so it defaults to 0. ToDataRow writes it
    ''' unconditionally, and a record with no building value therefore yields 0 in
    ''' INM_VALOR_ASEGURABLE, never DBNull.
    ''' </summary>
    <OEDAttributes(CSVHead:="BuildingTIV")> Public Property BuildingTIV As Double
    <OEDAttributes(CSVHead:="OtherTIV")> Public Property OtherTIV As Double?
    <OEDAttributes(CSVHead:="ContentsTIV")> Public Property ContentsTIV As Double?
    <OEDAttributes(CSVHead:="BITIV")> Public Property BITIV As Double?
    <OEDAttributes(CSVHead:="BIPOI")> Public Property BIPOI As Double?
#End Region
#Region "Financials"
    <OEDAttributes(CSVHead:="LocCurrency")> Public Property LocCurrency As String
    <OEDAttributes(CSVHead:="LocGrossPremium")> Public Property LocGrossPremium As Double?
    <OEDAttributes(CSVHead:="LocTax")> Public Property LocTax As Double?
    <OEDAttributes(CSVHead:="LocBrokerage")> Public Property LocBrokerage As Double?
    <OEDAttributes(CSVHead:="LocNetPremium")> Public Property LocNetPremium As Double?
    <OEDAttributes(CSVHead:="NonCatGroundUpLoss")> Public Property NonCatGroundUpLoss As Double?
    ''' <summary>
    ''' ToDataRow multiplies this by 100 into PORCENTAJE_RETENCION, so it is expected as a fraction.
    ''' For example, 0.35 is written as 35.
    ''' </summary>
    <OEDAttributes(CSVHead:="LocParticipation")> Public Property LocParticipation As Double?
    <OEDAttributes(CSVHead:="PayoutBasis")> Public Property PayoutBasis As Integer?
#End Region
#Region "Deductible and Limits"
    <OEDAttributes(CSVHead:="ReinsTag")> Public Property ReinsTag As String
    <OEDAttributes(CSVHead:="LocDedCode1Building")> Public Property LocDedCode1Building As Integer?
    <OEDAttributes(CSVHead:="LocDedType1Building")> Public Property LocDedType1Building As Integer?
    ''' <summary>
    ''' Building deductible. ToDataRow scales it by 100, as it also does for the Other, Contents and
    ''' BI deductibles: 0.02 becomes 2. The PD and All deductibles are not written by ToDataRow.
    ''' </summary>
    <OEDAttributes(CSVHead:="LocDed1Building")> Public Property LocDed1Building As Double?
    <OEDAttributes(CSVHead:="LocMinDed1Building")> Public Property LocMinDed1Building As Double?
    <OEDAttributes(CSVHead:="LocMaxDed1Building")> Public Property LocMaxDed1Building As Double?
    <OEDAttributes(CSVHead:="LocDedCode2Other")> Public Property LocDedCode2Other As Integer?
    <OEDAttributes(CSVHead:="LocDedType2Other")> Public Property LocDedType2Other As Integer?
    <OEDAttributes(CSVHead:="LocDed2Other")> Public Property LocDed2Other As Double?
    <OEDAttributes(CSVHead:="LocMinDed2Other")> Public Property LocMinDed2Other As Double?
    <OEDAttributes(CSVHead:="LocMaxDed2Other")> Public Property LocMaxDed2Other As Double?
    <OEDAttributes(CSVHead:="LocDedCode3Contents")> Public Property LocDedCode3Contents As Integer?
    <OEDAttributes(CSVHead:="LocDedType3Contents")> Public Property LocDedType3Contents As Integer?
    <OEDAttributes(CSVHead:="LocDed3Contents")> Public Property LocDed3Contents As Double?
    <OEDAttributes(CSVHead:="LocMinDed3Contents")> Public Property LocMinDed3Contents As Double?
    <OEDAttributes(CSVHead:="LocMaxDed3Contents")> Public Property LocMaxDed3Contents As Double?
    <OEDAttributes(CSVHead:="LocDedCode4BI")> Public Property LocDedCode4BI As Integer?
    <OEDAttributes(CSVHead:="LocDedType4BI")> Public Property LocDedType4BI As Integer?
    <OEDAttributes(CSVHead:="LocDed4BI")> Public Property LocDed4BI As Double?
    <OEDAttributes(CSVHead:="LocMinDed4BI")> Public Property LocMinDed4BI As Double?
    <OEDAttributes(CSVHead:="LocMaxDed4BI")> Public Property LocMaxDed4BI As Double?
    <OEDAttributes(CSVHead:="LocDedCode5PD")> Public Property LocDedCode5PD As Integer?
    <OEDAttributes(CSVHead:="LocDedType5PD")> Public Property LocDedType5PD As Integer?
    <OEDAttributes(CSVHead:="LocDed5PD")> Public Property LocDed5PD As Double?
    <OEDAttributes(CSVHead:="LocMinDed5PD")> Public Property LocMinDed5PD As Double?
    <OEDAttributes(CSVHead:="LocMaxDed5PD")> Public Property LocMaxDed5PD As Double?
    <OEDAttributes(CSVHead:="LocDedCode6All")> Public Property LocDedCode6All As Integer?
    <OEDAttributes(CSVHead:="LocDedType6All")> Public Property LocDedType6All As Integer?
    <OEDAttributes(CSVHead:="LocDed6All")> Public Property LocDed6All As Double?
    <OEDAttributes(CSVHead:="LocMinDed6All")> Public Property LocMinDed6All As Double?
    <OEDAttributes(CSVHead:="LocMaxDed6All")> Public Property LocMaxDed6All As Double?

    <OEDAttributes(CSVHead:="LocLimitCode1Building")> Public Property LocLimitCode1Building As Integer?
    <OEDAttributes(CSVHead:="LocLimitType1Building")> Public Property LocLimitType1Building As Integer?
    <OEDAttributes(CSVHead:="LocLimit1Building")> Public Property LocLimit1Building As Double?
    <OEDAttributes(CSVHead:="LocLimitCode2Other")> Public Property LocLimitCode2Other As Double?
    <OEDAttributes(CSVHead:="LocLimitType2Other")> Public Property LocLimitType2Other As Double?
    ''' <summary>
    ''' Copied unscaled to CONVENIO_LIMITE_MAXIMO. Limits keep their own units, while deductibles
    ''' are multiplied by 100.
    ''' </summary>
    <OEDAttributes(CSVHead:="LocLimit2Other")> Public Property LocLimit2Other As Double?
    <OEDAttributes(CSVHead:="LocLimitCode3Contents")> Public Property LocLimitCode3Contents As Integer?
    <OEDAttributes(CSVHead:="LocLimitType3Contents")> Public Property LocLimitType3Contents As Integer?
    <OEDAttributes(CSVHead:="LocLimit3Contents")> Public Property LocLimit3Contents As Double?
    <OEDAttributes(CSVHead:="LocLimitCode4BI")> Public Property LocLimitCode4BI As Integer?
    <OEDAttributes(CSVHead:="LocLimitType4BI")> Public Property LocLimitType4BI As Integer?
    ''' <summary>
    ''' Copied unscaled to CONSEC_LIMITE_MAXIMO, the BI limit column. ToDataRow writes only this
    ''' limit and LocLimit2Other.
    ''' </summary>
    <OEDAttributes(CSVHead:="LocLimit4BI")> Public Property LocLimit4BI As Double?
    <OEDAttributes(CSVHead:="LocLimitCode5PD")> Public Property LocLimitCode5PD As Integer?
    <OEDAttributes(CSVHead:="LocLimitType5PD")> Public Property LocLimitType5PD As Integer?
    <OEDAttributes(CSVHead:="LocLimit5PD")> Public Property LocLimit5PD As Double?
    <OEDAttributes(CSVHead:="LocLimitCode6All")> Public Property LocLimitCode6All As Integer?
    <OEDAttributes(CSVHead:="LocLimitType6All")> Public Property LocLimitType6All As Integer?
    <OEDAttributes(CSVHead:="LocLimit6All")> Public Property LocLimit6All As Double?
#End Region
#Region "BI Cover Dependency"
    <OEDAttributes(CSVHead:="BIWaitingPeriod")> Public Property BIWaitingPeriod As Integer?
#End Region
#Region "Peril Agnostic Hazard Fields"
    <OEDAttributes(CSVHead:="LocPeril")> Public Property LocPeril As String
    <OEDAttributes(CSVHead:="YearUpgraded")> Public Property YearUpgraded As Integer?
    <OEDAttributes(CSVHead:="SurgeLeakage")> Public Property SurgeLeakage As Double?
    <OEDAttributes(CSVHead:="SprinklerType")> Public Property SprinklerType As Integer?
    <OEDAttributes(CSVHead:="PercentSprinklered")> Public Property PercentSprinklered As Integer?
#End Region
#Region "Earthquake Specific Fields"
    <OEDAttributes(CSVHead:="RoofCover")> Public Property RoofCover As Integer?
    <OEDAttributes(CSVHead:="RoofYearBuilt")> Public Property RoofYearBuilt As Integer?
    <OEDAttributes(CSVHead:="RoofGeometry")> Public Property RoofGeometry As Integer?
    <OEDAttributes(CSVHead:="RoofEquipment")> Public Property RoofEquipment As Integer?
    <OEDAttributes(CSVHead:="RoofFrame")> Public Property RoofFrame As Integer?
    <OEDAttributes(CSVHead:="RoofMaintenance")> Public Property RoofMaintenance As Integer?
    <OEDAttributes(CSVHead:="BuildingCondition")> Public Property BuildingCondition As Integer?
    <OEDAttributes(CSVHead:="RoofAttachedStructures")> Public Property RoofAttachedStructures As Integer?
    <OEDAttributes(CSVHead:="RoofDeck")> Public Property RoofDeck As Integer?
    <OEDAttributes(CSVHead:="RoofPitch")> Public Property RoofPitch As Integer?
    <OEDAttributes(CSVHead:="RoofAnchorage")> Public Property RoofAnchorage As Integer?
    <OEDAttributes(CSVHead:="RoofDeckAttachment")> Public Property RoofDeckAttachment As Integer?
    <OEDAttributes(CSVHead:="RoofCoverAttachment")> Public Property RoofCoverAttachment As Integer?
    <OEDAttributes(CSVHead:="GlassType")> Public Property GlassType As Integer?
    <OEDAttributes(CSVHead:="LatticeType")> Public Property LatticeType As Integer?
#End Region
#Region "Flood Specific Fields"
    <OEDAttributes(CSVHead:="FloodZone")> Public Property FloodZone As String
#End Region
#Region "Earthquake and Flood Specific Fields"
    <OEDAttributes(CSVHead:="SoftStory")> Public Property SoftStory As Integer?
    <OEDAttributes(CSVHead:="Basement")> Public Property Basement As Integer?
    <OEDAttributes(CSVHead:="BasementLevelCount")> Public Property BasementLevelCount As Integer?
    <OEDAttributes(CSVHead:="WindowProtection")> Public Property WindowProtection As Integer?
    <OEDAttributes(CSVHead:="FoundationType")> Public Property FoundationType As Integer?
    <OEDAttributes(CSVHead:="WallAttachedStructure")> Public Property WallAttachedStructure As Integer?
    <OEDAttributes(CSVHead:="AppurtenantStructure")> Public Property AppurtenantStructure As Integer?
    <OEDAttributes(CSVHead:="ConstructionQuality")> Public Property ConstructionQuality As Integer?
    <OEDAttributes(CSVHead:="GroundEquipment")> Public Property GroundEquipment As Integer?
    <OEDAttributes(CSVHead:="EquipmentBracing")> Public Property EquipmentBracing As Integer?
    <OEDAttributes(CSVHead:="Flashing")> Public Property Flashing As Integer?
    <OEDAttributes(CSVHead:="BuildingShape")> Public Property BuildingShape As Integer?
    <OEDAttributes(CSVHead:="ShapeIrregularity")> Public Property ShapeIrregularity As Integer?
    <OEDAttributes(CSVHead:="Pounding")> Public Property Pounding As Integer?
    <OEDAttributes(CSVHead:="Ornamentation")> Public Property Ornamentation As Integer?
    <OEDAttributes(CSVHead:="SpecialEQConstruction")> Public Property SpecialEQConstruction As Integer?
    <OEDAttributes(CSVHead:="Retrofit")> Public Property Retrofit As Integer?
    <OEDAttributes(CSVHead:="CrippleWall")> Public Property CrippleWall As Integer?
    <OEDAttributes(CSVHead:="FoundationConnection")> Public Property FoundationConnection As Integer?
    <OEDAttributes(CSVHead:="ShortColumn")> Public Property ShortColumn As Integer?
    <OEDAttributes(CSVHead:="Fatigue")> Public Property Fatigue As Integer?
    <OEDAttributes(CSVHead:="Cladding")> Public Property Cladding As Integer?
    <OEDAttributes(CSVHead:="BIPreparedness")> Public Property BIPreparedness As Integer?
    <OEDAttributes(CSVHead:="BIRedundancy")> Public Property BIRedundancy As Integer?
    <OEDAttributes(CSVHead:="FirstFloorHeight")> Public Property FirstFloorHeight As Double?
    <OEDAttributes(CSVHead:="FirstFloorHeightUnit")> Public Property FirstFloorHeightUnit As Integer?
    <OEDAttributes(CSVHead:="Datum")> Public Property Datum As String
    <OEDAttributes(CSVHead:="GroundElevation")> Public Property GroundElevation As Double?
    <OEDAttributes(CSVHead:="GroundElevationUnit")> Public Property GroundElevationUnit As Integer?
    <OEDAttributes(CSVHead:="Tank")> Public Property Tank As Integer?
    <OEDAttributes(CSVHead:="Redundancy")> Public Property Redundancy As Integer?
    <OEDAttributes(CSVHead:="InternalPartition")> Public Property InternalPartition As Integer?
#End Region
#Region "Wind Specific Fields"
    <OEDAttributes(CSVHead:="ExternalDoors")> Public Property ExternalDoors As Integer?
    <OEDAttributes(CSVHead:="Torsion")> Public Property Torsion As Integer?
    <OEDAttributes(CSVHead:="MechanicalEquipmentSide")> Public Property MechanicalEquipmentSide As Integer?
    <OEDAttributes(CSVHead:="ContentsWindVuln")> Public Property ContentsWindVuln As Integer?
#End Region
#Region "Flood Specific Fields"
    <OEDAttributes(CSVHead:="ContentsFloodVuln")> Public Property ContentsFloodVuln As Integer?
    <OEDAttributes(CSVHead:="ContentsQuakeVuln")> Public Property ContentsQuakeVuln As Integer?
    <OEDAttributes(CSVHead:="SmallDebris")> Public Property SmallDebris As Integer?
    <OEDAttributes(CSVHead:="FloorsOccupied")> Public Property FloorsOccupied As String
    <OEDAttributes(CSVHead:="FloodDefenseHeight")> Public Property FloodDefenseHeight As Double?
    <OEDAttributes(CSVHead:="FloodDefenseHeightUnit")> Public Property FloodDefenseHeightUnit As Integer?
    <OEDAttributes(CSVHead:="FloodDebrisResilience")> Public Property FloodDebrisResilience As Integer?
    <OEDAttributes(CSVHead:="BaseFloodElevation")> Public Property BaseFloodElevation As Double?
    <OEDAttributes(CSVHead:="BaseFloodElevationUnit")> Public Property BaseFloodElevationUnit As Integer?
    <OEDAttributes(CSVHead:="BuildingHeight")> Public Property BuildingHeight As Double?
    <OEDAttributes(CSVHead:="BuildingHeightUnit")> Public Property BuildingHeightUnit As Double?
    <OEDAttributes(CSVHead:="BuildingValuation")> Public Property BuildingValuation As String
    <OEDAttributes(CSVHead:="TreeExposure")> Public Property TreeExposure As Integer?
    <OEDAttributes(CSVHead:="Chimney")> Public Property Chimney As Integer?
    <OEDAttributes(CSVHead:="BuildingType")> Public Property BuildingType As Integer?
    <OEDAttributes(CSVHead:="Packaging")> Public Property Packaging As Integer?
    <OEDAttributes(CSVHead:="Protection")> Public Property Protection As Integer?
    <OEDAttributes(CSVHead:="SalvageProtection")> Public Property SalvageProtection As Integer?
    <OEDAttributes(CSVHead:="ValuablesStorage")> Public Property ValuablesStorage As Integer?
    <OEDAttributes(CSVHead:="DaysHeld")> Public Property DaysHeld As Integer?
    <OEDAttributes(CSVHead:="BrickVeneer")> Public Property BrickVeneer As Integer?
    <OEDAttributes(CSVHead:="FEMACompliance")> Public Property FEMACompliance As Integer?
    <OEDAttributes(CSVHead:="CustomFloodSOP")> Public Property CustomFloodSOP As Integer?
    <OEDAttributes(CSVHead:="CustomFloodZone")> Public Property CustomFloodZone As String
#End Region
#Region "Railroad Specific Fields"
    <OEDAttributes(CSVHead:="MultiStoryHall")> Public Property MultiStoryHall As Integer?
    <OEDAttributes(CSVHead:="BuildingExteriorOpening")> Public Property BuildingExteriorOpening As Integer?
    <OEDAttributes(CSVHead:="ServiceEquipmentProtection")> Public Property ServiceEquipmentProtection As Integer?
    <OEDAttributes(CSVHead:="TallOneStory")> Public Property TallOneStory As Integer?
    <OEDAttributes(CSVHead:="TerrainRoughness")> Public Property TerrainRoughness As Integer?
    <OEDAttributes(CSVHead:="NumberOfOccupants")> Public Property NumberOfOccupants As Integer?
    <OEDAttributes(CSVHead:="Payroll")> Public Property Payroll As Integer?
    <OEDAttributes(CSVHead:="StaticMotorVehicle")> Public Property StaticMotorVehicle As Integer?
#End Region
#Region "Conditional Fields"
    <OEDAttributes(CSVHead:="CondTag")> Public Property CondTag As String
#End Region
#Region "Flexi-Loc Fields"
    ''' <summary>
    ''' The Flexi-Loc integers below map one to one onto ToDataRow columns when they have a value.
    ''' The exceptions are FlexiLocBeachFront, which is recoded through PrimeraLineaMar, and fields
    ''' ToDataRow never references.
    ''' </summary>
    <OEDAttributes(CSVHead:="FlexiLocOverweight")> Public Property FlexiLocOverweight As Integer?
    <OEDAttributes(CSVHead:="FlexiLocIrregularitiesInPlant")> Public Property FlexiLocIrregularitiesInPlant As Integer?
    <OEDAttributes(CSVHead:="FlexiLocShortColumn")> Public Property FlexiLocShortColumn As Integer?
    <OEDAttributes(CSVHead:="FlexiLocPosibilityOfPounding")> Public Property FlexiLocPosibilityOfPounding As Integer?
    <OEDAttributes(CSVHead:="FlexiLocCorner")> Public Property FlexiLocCorner As Integer?
    <OEDAttributes(CSVHead:="FlexiLocIrregularitiesInElevation")> Public Property FlexiLocIrregularitiesInElevation As Integer?
    <OEDAttributes(CSVHead:="FlexiLocSubsidence")> Public Property FlexiLocSubsidence As Integer?
    <OEDAttributes(CSVHead:="FlexiLocPreviousDamage")> Public Property FlexiLocPreviousDamage As Integer?
    <OEDAttributes(CSVHead:="FlexiLocRepaired")> Public Property FlexiLocRepaired As Integer?
    <OEDAttributes(CSVHead:="FlexiLocStory")> Public Property FlexiLocStory As Integer?
    ''' <summary>
    ''' Written unchanged to SOBREELEVACION_DESPLANTE when it has a value.
    ''' </summary>
    <OEDAttributes(CSVHead:="FlexiLocSuperelevation_Desplant")> Public Property FlexiLocSuperelevation_Desplant As Integer?
    <OEDAttributes(CSVHead:="FlexiLocRoofCoverType")> Public Property FlexiLocRoofCoverType As Integer?
    <OEDAttributes(CSVHead:="FlexiLocRoofCoverGeometry")> Public Property FlexiLocRoofCoverGeometry As Integer?
    <OEDAttributes(CSVHead:="FlexiLocNearbyObjects")> Public Property FlexiLocNearbyObjects As Integer?
    <OEDAttributes(CSVHead:="FlexiLocRooftop")> Public Property FlexiLocRooftop As Integer?
    <OEDAttributes(CSVHead:="FlexiLocGlassSize")> Public Property FlexiLocGlassSize As Integer?
    <OEDAttributes(CSVHead:="FlexiLocWindowsType")> Public Property FlexiLocWindowsType As Integer?
    <OEDAttributes(CSVHead:="FlexiLocDomesType")> Public Property FlexiLocDomesType As Integer?
    <OEDAttributes(CSVHead:="FlexiLocWindowsSupport")> Public Property FlexiLocWindowsSupport As Integer?
    <OEDAttributes(CSVHead:="FlexiCodeGlassPercentage")> Public Property FlexiLocGlassPercentage As Integer?
    <OEDAttributes(CSVHead:="FlexiLocDomesPercentage")> Public Property FlexiLocDomesPercentage As Integer?
    <OEDAttributes(CSVHead:="FlexiLocFacade")> Public Property FlexiLocFacade As Integer?
    <OEDAttributes(CSVHead:="FlexiLocRetainingWalls")> Public Property FlexiLocRetainingWalls As Integer?
#End Region
#Region "OED Fields"
    <OEDAttributes(CSVHead:="OEDVersion")> Public Property OEDVersion As String
    <OEDAttributes(CSVHead:="IsAggregate")> Public Property IsAggregate As Integer?
    <OEDAttributes(CSVHead:="OccupantPeriod")> Public Property OccupantPeriod As Integer?
#End Region
    ''' <summary>
    ''' Declared outside any region. ToDataRow does not copy it directly: it passes the value
    ''' through PrimeraLineaMar, which reduces it to 1 or 2 before it reaches PRIMERA_LINEA_MAR.
    ''' </summary>
    <OEDAttributes(CSVHead:="FlexiLocBeachFront")> Public Property FlexiLocBeachFront As Integer?
    <OEDAttributes(CSVHead:="FlexiLocSoftStory")> Public Property FlexiLocSoftStory As Integer?
#Region "Extensions"

    ''' <summary>
    ''' Produces a comma-separated line of every public property value of this instance, with
    ''' Nothing shown as an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim t As Type = Me.GetType()
        ' GetProperties is not guaranteed by .NET to return properties in declaration order, so
        ' the column order of the output string follows whatever order reflection gives.
        Dim props As IList(Of System.Reflection.PropertyInfo) = New List(Of System.Reflection.PropertyInfo)(t.GetProperties())
        ' GetValue is called twice per property, once for the null check and once for formatting.
        ' A Nullable with no value boxes to Nothing and takes the empty-string branch. Values are
        ' formatted with ToString under the current culture, with no quoting.
        Dim results As List(Of String) = props.Select(Function(i) If(i.GetValue(Me) IsNot Nothing, i.GetValue(Me).ToString(), "")).ToList()

        ' For example, three properties holding 5, Nothing and "A" give "5,,A".
        Return String.Join(",", results)
    End Function

    ''' <summary>
    ''' Returns the value of the property whose name matches propName, or String.Empty when no
    ''' property has that name. The match is on the .NET property name, not the CSVHead text.
    ''' </summary>
    Public Function getFieldValue(propName As String) As String
        Dim t As Type = Me.GetType()
        Dim props As IList(Of System.Reflection.PropertyInfo) = New List(Of System.Reflection.PropertyInfo)(t.GetProperties())
        Dim results As String = String.Empty

        ' A linear scan over all public properties, stopping at the first name match. The
        ' comparison uses VB string =, so its case rules follow the project's Option Compare
        ' setting.
        For Each i As Reflection.PropertyInfo In props
            If i.Name = propName Then
                ' GetValue returns Object, and assigning it to a String needs an implicit
                ' late-bound conversion. For example, a Double? holding 12.5 becomes "12.5", while
                ' an unset nullable or a Nothing string yields Nothing rather than String.Empty.
                results = i.GetValue(Me)
                Return results
            End If
            ' Reset on each miss. This makes the final Return yield String.Empty when the loop
            ' finishes without a match, including when there are no properties at all.
            results = String.Empty
        Next

        Return results
    End Function

    ''' <summary>
    ''' Fills an existing DataRow in place. The row must already have every column named below, or
    ''' the DataRow indexer throws on the first missing one. Values are assigned as boxed Objects,
    ''' so the column types must accept them.
    ''' </summary>
    Public Sub ToDataRow(ByRef dr As DataRow)

        ' Identifying columns are copied without HasValue or null checks, unlike most columns
        ' below.
        dr("NUM_POLIZA") = AccNumber
        dr("NUM_REGISTRO") = LocNumber
        ' Start and end dates are always written as DBNull; LocInceptionDate and LocExpiryDate are
        ' not read here.
        dr("FECHA_INICIO") = DBNull.Value
        dr("FECHA_FIN") = DBNull.Value
        ' Written directly because BuildingTIV is non-nullable, so 0 appears whenever the value
        ' was never set.
        dr("INM_VALOR_ASEGURABLE") = BuildingTIV
        ' This class's own IIf is called here, and it receives both branch values already
        ' evaluated. When ContentsTIV has a value, its boxed form carries the underlying Double,
        ' which is stored in the row.
        dr("CONT_VALOR_ASEGURABLE") = IIf(ContentsTIV.HasValue, ContentsTIV, DBNull.Value)
        dr("CONSEC_VALOR_ASEGURABLE") = IIf(BITIV.HasValue, BITIV, DBNull.Value)
        dr("CONVENIO_VALOR_ASEGURABLE") = IIf(OtherTIV.HasValue, OtherTIV, DBNull.Value)
        ' Nullable multiplication is safe to evaluate eagerly: with no value, LocParticipation *
        ' 100.0 is itself Nothing and is discarded in favour of DBNull. With 0.8 the row gets 80.
        dr("PORCENTAJE_RETENCION") = IIf(LocParticipation.HasValue, LocParticipation * 100.0, DBNull.Value)
        ' The first-risk type and amount are fixed at 0 regardless of the record.
        dr("TIPO_PRIMER_RIESGO") = 0
        dr("MONTO_PRIMER_RIESGO") = 0
        dr("CONSEC_LIMITE_MAXIMO") = IIf(LocLimit4BI.HasValue, LocLimit4BI, DBNull.Value)
        dr("CONSEC_PERIODO_COBERTURA") = DBNull.Value
        dr("CONVENIO_LIMITE_MAXIMO") = IIf(LocLimit2Other.HasValue, LocLimit2Other, DBNull.Value)
        ' Deductibles for building, contents, BI and other are each scaled by 100 when present.
        ' For example, LocDed3Contents = 0.05 writes 5 to CONT_DEDUCIBLE.
        dr("INM_DEDUCIBLE") = IIf(LocDed1Building.HasValue, LocDed1Building * 100.0, DBNull.Value)
        dr("CONT_DEDUCIBLE") = IIf(LocDed3Contents.HasValue, LocDed3Contents * 100.0, DBNull.Value)
        dr("CONSEC_DEDUCIBLE") = IIf(LocDed4BI.HasValue, LocDed4BI * 100.0, DBNull.Value)
        dr("CONVENIO_DEDUCIBLE") = IIf(LocDed2Other.HasValue, LocDed2Other * 100.0, DBNull.Value)
        ' All four coinsurance columns are constant zeros; no property of this class feeds them.
        dr("INM_COASEGURO") = 0
        dr("CONT_COASEGURO") = 0
        dr("CONSEC_COASEGURO") = 0
        dr("CONVENIO_COASEGURO") = 0
        ' The state key is always DBNull; no field here supplies it.
        dr("CLAVE_ESTADO") = DBNull.Value
        ' Falls back to a fixed default code so that CODIGO_POSTAL is never DBNull or empty. A
        ' record with PostalCode = "" gets the default, and "06000" is kept.
        dr("CODIGO_POSTAL") = IIf(String.IsNullOrEmpty(PostalCode), "98000", PostalCode)
        dr("LONGITUD") = IIf(Longitude.HasValue, Longitude, DBNull.Value)
        dr("LATITUD") = IIf(Latitude.HasValue, Latitude, DBNull.Value)

        ' PrimeraLineaMar(FlexiLocBeachFront) is evaluated before IIf chooses a branch, so it runs
        ' even when FlexiLocBeachFront has no value, and its result is then discarded for DBNull.
        ' With a value of 1 the column gets 1; with 0 or any other number it gets 2.
        dr("PRIMERA_LINEA_MAR") = IIf(FlexiLocBeachFront.HasValue, PrimeraLineaMar(FlexiLocBeachFront), DBNull.Value)
        ' The lake-front, roughness and coverage-period columns are always DBNull here.
        dr("PRIMERA_LINEA_LAGO") = DBNull.Value
        dr("SOBREELEVACION_DESPLANTE") = IIf(FlexiLocSuperelevation_Desplant.HasValue, FlexiLocSuperelevation_Desplant, DBNull.Value)
        dr("RUGOSIDAD") = DBNull.Value
        dr("USO_INMUEBLE") = IIf(OccupancyCode.HasValue, OccupancyCode, DBNull.Value)
        dr("NUM_PISOS") = IIf(NumberOfStoreys.HasValue, NumberOfStoreys, DBNull.Value)
        dr("PISO") = IIf(FlexiLocStory.HasValue, FlexiLocStory, DBNull.Value)
        dr("TIPO_CUBIERTA") = IIf(FlexiLocRoofCoverType.HasValue, FlexiLocRoofCoverType, DBNull.Value)
        dr("FORMA_CUBIERTA") = IIf(FlexiLocRoofCoverGeometry.HasValue, FlexiLocRoofCoverGeometry, DBNull.Value)
        dr("IRRE_PLANTA") = IIf(FlexiLocIrregularitiesInPlant.HasValue, FlexiLocIrregularitiesInPlant, DBNull.Value)
        dr("OBJETOS_CERCA") = IIf(FlexiLocNearbyObjects.HasValue, FlexiLocNearbyObjects, DBNull.Value)
        dr("AZOTEA") = IIf(FlexiLocRooftop.HasValue, FlexiLocRooftop, DBNull.Value)
        dr("TAMAÑO_CRISTAL") = IIf(FlexiLocGlassSize.HasValue, FlexiLocGlassSize, DBNull.Value)
        dr("TIPO_VENTANAS") = IIf(FlexiLocWindowsType.HasValue, FlexiLocWindowsType, DBNull.Value)
        dr("TIPO_DOMOS") = IIf(FlexiLocDomesType.HasValue, FlexiLocDomesType, DBNull.Value)
        dr("SOPORTE_VENTANA") = IIf(FlexiLocWindowsSupport.HasValue, FlexiLocWindowsSupport, DBNull.Value)
        dr("PORCENTAJE_CRISTAL_FACHADAS") = IIf(FlexiLocGlassPercentage.HasValue, FlexiLocGlassPercentage, DBNull.Value)
        dr("PORCENTAJE_DOMOS") = IIf(FlexiLocDomesPercentage.HasValue, FlexiLocDomesPercentage, DBNull.Value)
        dr("OTROS_FACHADA") = IIf(FlexiLocFacade.HasValue, FlexiLocFacade, DBNull.Value)
        dr("MUROS_CONTENCION") = IIf(FlexiLocRetainingWalls.HasValue, FlexiLocRetainingWalls, DBNull.Value)
    End Sub
    ''' <summary>
    ''' Defined on this class, so the unqualified IIf calls in ToDataRow bind here rather than to
    ''' the VB runtime helper. Both val1 and val2 are evaluated by the caller before the call, so
    ''' neither is skipped.
    ''' </summary>
    Public Function IIf(val As Boolean, val1 As Object, val2 As Object) As Object
        ' Returns the first object when the condition is true and the second otherwise. No
        ' conversion is applied, so the row receives exactly the boxed value passed in.
        If val Then Return val1
        Return val2
    End Function
    ''' <summary>
    ''' Maps a beach-front flag to 1 or 2: only a value equal to 1 returns 1, and every other value
    ''' returns 2. Because val is Object, the comparisons are late-bound and depend on Option Strict
    ''' being off.
    ''' </summary>
    Public Function PrimeraLineaMar(val As Object) As Integer
        ' A value of 0 is tested first, although it returns the same 2 as the Else branch. For
        ' example, 0 gives 2, 1 gives 1, and 7 gives 2.
        If (val = 0) Then
            Return 2
        ElseIf val = 1 Then
            ' The only input that produces 1.
            Return 1
        Else
            ' Any value other than 0 or 1 (for example 2 or -1) also maps to 2, so the output is
            ' always either 1 or 2.
            Return 2
        End If

    End Function
#End Region

End Class
