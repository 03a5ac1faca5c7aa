''' <summary>
''' Reinsurance info, defines reinsurance policies from OED.
''' Based on Reinsurance Info Table in OED
''' There is a single reinsurance program for the whole portfolio.
''' </summary>
Public Class ReinsInfo
    ''' <summary>
    ''' Reinsurance program code
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsNumber")>
    Public Property ReinsNumber As Integer       ' Reinsurance program code REQUIRED
    ''' <summary>
    ''' Reinsurance program name
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsName")>
    Public Property ReinsName As String    ' Reinsurance program name REQUIRED
    ''' <summary>
    ''' Reinsurance program layer
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsLayerNumber")>
    Public Property ReinsLayerNumber As Nullable(Of Integer)  ' Reinsurance program layer number? REQUIRED
    ''' <summary>
    ''' "REIN", - Optionally used for terrorism, pandemic, etc. Ensure that a risklimit/occ/agg/ is specified.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsPeril")>
    Public Property ReinsPeril As String     ' "REIN", - Optionally used for terrorism, pandemic, etc. Ensure that a risklimit/occ/agg/ is specified.
    ''' <summary>
    ''' Reinsurance program start
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsInceptionDate")>
    Public Property ReinsInceptionDate As Nullable(Of DateTime)   ' Start date of reinsurance program REQUIRED
    ''' <summary>
    ''' Reinsurance program end.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsExpiryDate")>
    Public Property ReinsExpiryDate As Nullable(Of DateTime)    ' End date of reinsurance program REQUIRED
    ''' <summary>
    ''' % of exposures under policy covered by ceded amount
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="CededPercent")>
    Public Property CededPercent As Nullable(Of Single)  '[Number] % of exposures under policy covered by ceded amount. Used if scope file specifies a subperil/occupancy.(How is this used?) REQUIRED
    ''' <summary>
    ''' Deductible monetary value per risk
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="RiskLimit")>
    Public Property RiskLimit As Nullable(Of Single) ' Max amount per risk
    ''' <summary>
    ''' Risk deductible amount $ or %, per event deductible
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="RiskAttachment")>
    Public Property RiskAttachment As Nullable(Of Single) ' [Number] Amount or Rate . Net loss retained by cedent - either  $ or % per risk. Applies to each risk and subordinate to the Occ attachment. If 0 or blank, no attachment applied.
    ''' <summary>
    ''' Maximum amount per occurance
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="OccLimit")>
    Public Property OccLimit As Nullable(Of Single)
    ''' <summary>
    ''' Risk deductible amount $ or %, per event deductible
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="OccAttachment")>
    Public Property OccAttachment As Nullable(Of Single)
    ''' <summary>
    ''' [Amount] Similar to Deductible, with the exception that a Franchise Deductible is applied to gross losses. Once gross losses exceed the Occurrence Franchise Deductible, the Occurrence Limit is applied to these gross, not net losses. Only one of Occurrence Franchise Deductible, Occurrence Attachment, and Occurrence Reverse Franchise should be specified. If more than one is specified, the following precedence is used: 1. Occurrence Attachment, 2. Occurrence Franchise Deductible, 3. Occurrence Reverse Franchise.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="OccFranchiseDed")>
    Public Property OccFranchiseDed As Nullable(Of Single)    ' [Amount] Similar to Deductible, with the exception that a Franchise Deductible is applied to gross losses. Once gross losses exceed the Occurrence Franchise Deductible, the Occurrence Limit is applied to these gross, not net losses. Only one of Occurrence Franchise Deductible, Occurrence Attachment, and Occurrence Reverse Franchise should be specified. If more than one is specified, the following precedence is used: 1. Occurrence Attachment, 2. Occurrence Franchise Deductible, 3. Occurrence Reverse Franchise.
    ''' <summary>
    ''' Amount] Similar to Deductible, with the exception that once the Reverse Franchise is met, Occurrence Limit is applied to net losses. Once gross losses exceed the Occurrence Reverse Franchise, the Occurrence Limit is applied to these gross, not net losses. Only one of Occurrence Franchise Deductible, Occurrence Attachment, and Occurrence Reverse Franchise should be specified. If more than one is specified, the following precedence is used: 1. Occurrence Attachment, 2. Occurrence Franchise Deductible, 3. Occurrence Reverse Franchise.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="OccReverseFranchise")>
    Public Property OccReverseFranchise As Nullable(Of Single) ' [Amount] Similar to Deductible, with the exception that once the Reverse Franchise is met, Occurrence Limit is applied to net losses. Once gross losses exceed the Occurrence Reverse Franchise, the Occurrence Limit is applied to these gross, not net losses. Only one of Occurrence Franchise Deductible, Occurrence Attachment, and Occurrence Reverse Franchise should be specified. If more than one is specified, the following precedence is used: 1. Occurrence Attachment, 2. Occurrence Franchise Deductible, 3. Occurrence Reverse Franchise.
    ''' <summary>
    ''' Maximum aggregate losses over period
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="AggLimit")>
    Public Property AggLimit As Nullable(Of Single)  ' [Amount or Rate] Max aggregate loss ceded to reinsurance - must be annual Aggregate
    ''' <summary>
    ''' [Amount or Rate] Minimum amount of net loss which must be reached before any reinsurance recoveries are made. Option available to enter this is in either gross or as a percentage of the policy. (If percentage, is this total sum insured for location or at portfolio (account?) level
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="AggAttachment")>
    Public Property AggAttachment As Nullable(Of Single) ' [Amount or Rate] Minimum amount of net loss which must be reached before any reinsurance recoveries are made. Option available to enter this is in either gross or as a percentage of the policy. (If percentage, is this total sum insured for location or at portfolio (account?) level
    ''' <summary>
    ''' Period of recoveries
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="AggPeriod")>
    Public Property AggPeriod As Nullable(Of Single)  ' Period of recoveries
    ''' <summary>
    ''' [Number] % of program covered by specified Retention/Occ/AAL/Payouts/Premium/Facultativemer. If not specified defaults to 100% 
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="PlacedPercent")>
    Public Property PlacedPercent As Single '[Number] % of program covered by specified Retention/Occ/AAL/Payouts/Premium/Facultativemer. If not specified defaults to 100% 
    ''' <summary>
    ''' [Code] Monetary units for reinsurance program
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsCurrency")>
    Public Property ReinsCurrency As String  '[Code] Monetary units for reinsurance program
    ''' <summary>
    ''' [Number] Value determining relative priorities of reinsurance program, 1 higher than 2 so structure fromprogram is called. numbers not letters.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="InuringPriority")>
    Public Property InuringPriority As Short     '[Number] Value determining relative priorities of reinsurance program, 1 higher than 2 so structure fromprogram is called. numbers not letters.
    ''' <summary>
    ''' Type of Reinsurance
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsType")>
    Public Property ReinsType As String    '[Code]  Type of Reinsurance
    ''' <summary>
    ''' Types of values used to determine when an XL program starts to respond.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="AttachmentBasis")>
    Public Property AttachmentBasis As String ': String[ Value, Rate] Types of values used to determine when an XL program starts to respond.
    ''' <summary>
    ''' [Number] Number of times a treaty limit can be reused, blank or 0 if treaty limit aggregate, -1 if free coverage limit, n if limited 
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="Reinstatement")>
    Public Property Reinstatement As Nullable(Of Short) ' [Number] Number of times a treaty limit can be reused, blank or 0 if treaty limit aggregate, -1 if free coverage limit, n if limited 
    ''' <summary>
    ''' [Code] Net, Pro Rata back dated to inception, Pro Rata from reinstatement
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinstatementCharge")>
    Public Property ReinstatementCharge As String ' [Code] Net, Pro Rata back dated to inception, Pro Rata from reinstatement
    ''' <summary>
    ''' Reinsurance premium
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsPremium")>
    Public Property ReinsPremium As Nullable(Of Single) ' [Amount] Reinsurance premium
    ''' <summary>
    ''' [Number] If we assume to cover the full program may only place a % - 
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="DeemedPercentPlaced")>
    Public Property DeemedPercentPlaced As Nullable(Of Single) ' [Number] If we assume to cover the full program may only place a % - 
    ''' <summary>
    ''' Currency Exchange Rate if Treaty contract currency different to Portfolio currency
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsFXrate")>
    Public Property ReinsFXrate As Nullable(Of Single) ' Currency Exchange Rate if Treaty contract currency different to Portfolio currency
    ''' <summary>
    ''' Percentage of treaty covered by one \most, ceded reinsurance share for each ReinsNumber.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="TreatyShare")>
    Public Property TreatyShare As Nullable(Of Single)     ' Percentage of treaty covered by one \most, ceded reinsurance share for each ReinsNumber.
    ''' <summary>
    ''' Default TRUE, treaty dates apply, if false, lookthru analysis treaty dates do not apply
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="UseReinsDates")>
    Public Property UseReinsDates As String '|  [Code] Default TRUE, treaty dates apply, if false, lookthru analysis treaty dates do not apply
    ''' <summary>
    ''' [Number] Level of cascade (1 = primary, 2 secondary UNKNOWN)
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="RiskLevel")>
    Public Property RiskLevel As String ' |  [Number] Level of cascade (1 = primary, 2 secondary UNKNOWN)
    ''' <summary>
    ''' ! optional but if used, only allowance is 2.0.0.4
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="OEDVersion")>
    Public Property OEDVersion As String '|'[Code] (Optional)  OED spec version is (2.0.0.4)

End Class

''' <summary>
''' A ReinsScope is used to filter expousres for a particular ReinsuranceInfo
''' </summary>
Public Class ReinsScope
    ''' <summary>
    ''' Reinsurance program number.
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsNumber")>
    Public Property ReinsNumber As Integer '|  [Number] Reinsurance Program Identifier
    ''' <summary>
    ''' Portfolio Identifier. Ensure consisstency with inuringpriority -optional but must match inuring priority
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="PortNumber")>
    Public Property PortNumber As String '|  [Number] Portfolio Identifier. Ensure consisstency with inuringpriority -optional but must match inuring priority
    ''' <summary>
    ''' [Number] Account number - Only required if seperate insured entities
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="AccNumber")>
    Public Property AccNumber As String '|  [Number] Account number - Only required if seperate insured entities

    ''' <summary>
    ''' [Number] Policy number  - Only required if seperate insured entities
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="PolNumber")>
    Public Property PolNumber As String '|  [Number]          Policy number  - Only required if seperate insured entities

    ''' <summary>
    '''[Number] Location group identifier - Optional to allow the aggregation of locations 
    '''Only required if only specific subset of locations in location file are in scope 
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="LocGroup")>
    Public Property LocGroup As String  '|  [Number] Location group identifier - Optional to allow the aggregation of locations 
    ''' <summary>
    '''[Number] Location Identifier     Location file LocNumber  for  the  insured  location
    '''Only required if only specific subset of locations in location file are in scope 
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="LocNumber")>
    Public Property LocNumber As String       ' [Number] |  Location file LocNumber  for  the  insured  location
    ''' <summary>
    ''' [Name] Cedant
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="CedantName")>
    Public Property CedantName As String     ' Cedant
    ''' <summary>
    ''' [Name] Producer
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ProducerName")>
    Public Property ProducerName As String   ' Producer
    ''' <summary>
    ''' LOB
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="LOB")>
    Public Property LOB As String        ' Line of Business
    ''' <summary>
    '''[Code] ISO 3166-1 Alpha-3 - Mandatory if company / region specific treaties not used. (Why do we not just use LocGroupRemark)
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="CountryCode")>
    Public Property CountryCode As String '|  [Code] ISO 3166-1 Alpha-3 - Mandatory if company / region specific treaties not used. (Why do we not just use LocGroupRemark)
    ''' <summary>
    ''' [Name] Defines segregation of reinsurance book, selects appropriate subrecord based on TIV and within a defined subperil grade value. Can be blank or any if no subrecord is defined. (I don,t understand this. Probably related to rating/grading)
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="ReinsTag")>
    Public Property ReinsTag As String  '|  [Name] Defines segregation of reinsurance book, selects appropriate subrecord based on TIV and within a defined subperil grade value. Can be blank or any if no subrecord is defined. (I don,t understand this. Probably related to rating/grading)
    ''' <summary>
    ''' % of exposures under policy covered by ceded amount
    ''' [Code] Ceded Share - required if subperil / occ codes specified
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="CededPercent")>
    Public Property CededPercent As Nullable(Of Single)   'Mandatory if occupancy or subperil coverage specified, default 100% if not
    ''' <summary>
    ''' ! optional but if used, only allowance is 2.0.0.4
    ''' </summary>
    ''' <returns></returns>
    <OEDAttributes(CSVHead:="OEDVersion")>
    Public Property OEDVersion As String '|'[Code] (Optional)  OED spec version is (2.0.0.4)

    ''' <summary>
    ''' Writes the record as one comma-separated line holding every public property value, with no
    ''' header row. The CSVHead names in the OEDAttributes are not read here, so the line carries
    ''' values only. A value that holds a comma or a double quote, such as a CedantName with a
    ''' comma, is enclosed in double quotes with any inner double quote doubled, so it stays one
    ''' field when the line is split again.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Uses the runtime type, not ReinsScope itself. A class derived from this one would add
        ' its own public properties to the line, so the field count follows the object actually
        ' passed in.
        Dim t As Type = Me.GetType()
        ' GetProperties with no binding flags returns the public properties only, the same
        ' thirteen that carry an OED column. Reflection does not promise declaration order, and
        ' nothing here sorts the list, so column order follows whatever order the properties come
        ' back in. Any reader that maps fields by position depends on that order staying the same.
        Dim pInfoList As IList(Of Reflection.PropertyInfo) = New List(Of Reflection.PropertyInfo)(t.GetProperties())
        ' A Nullable(Of Single) with no value boxes to Nothing, so an unset CededPercent is
        ' written as an empty field, not as 0. A string left as Nothing and an empty string give
        ' the same empty field, and a reader cannot tell them apart. ReinsNumber is a plain
        ' Integer and is never empty; when it was never set it is written as 0. Number formatting
        ' uses the invariant culture, so a CededPercent of 12.5 is written as 12.5 under any
        ' culture.
        Dim out = pInfoList.Select(Function(i) If(i.GetValue(Me) IsNot Nothing, Account.CsvField(Convert.ToString(i.GetValue(Me), Globalization.CultureInfo.InvariantCulture)), "")).ToList()
        ' With the properties in declaration order, ReinsNumber 1, CededPercent 100 and every
        ' string unset gives "1,,,,,,,,,,,100,". That is thirteen fields with twelve separators.
        ' The trailing comma comes from the empty OEDVersion.
        Return String.Join(",", out)
    End Function

End Class
