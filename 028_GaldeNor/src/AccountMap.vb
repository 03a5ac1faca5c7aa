' Builds the CsvHelper class map used to read Account records from CSV, starting with an automatic
' map of Account's members and then marking a long list of them optional. With Optional set, a
' file whose header lacks one of these columns still reads: the reader skips that member and
' leaves it as the new Account object had it. The list runs through account, policy, step-function
' and condition members, and the policy, step and condition groups each appear twice. The map
' holds no state beyond the member maps built in the constructor, and it acts only when a reader
' is given this map.
Imports CsvHelper.Configuration

Public Class AccountMap
    Inherits ClassMap(Of Account)
    ''' <summary>
    ''' All configuration happens at construction, so the map is complete before any reader uses it.
    ''' The steps must run in order: AutoMap first, then the Optional adjustments.
    ''' </summary>
    Sub New()
        ' AutoMap creates one member map per mapped Account member, with each header named after
        ' its member, and picks type converters from the member types. It builds them under a
        ' configuration for the invariant culture, not the machine's culture. Every Map call below
        ' then looks up one of these maps and changes only its Optional flag, so header names and
        ' conversion still come from this step.
        AutoMap(System.Globalization.CultureInfo.InvariantCulture)

        'watch out for nullables
        Map(Function(f) f.PortName).Optional
        ' Optional only matters on reading. If the header row has no PortNotes column, no
        ' missing-field error is raised for it and the member keeps its starting value. An Account
        ' member not named anywhere in this list keeps the required setting AutoMap gives it.
        Map(Function(f) f.PortNotes).Optional
        ' Account number, name, group and status are all optional as well, so this map on its own
        ' does not ensure that a row carries any of them.
        Map(Function(f) f.AccNumber).Optional
        Map(Function(f) f.AccName).Optional
        Map(Function(f) f.AccGroup).Optional
        Map(Function(f) f.AccStatus).Optional

        '15 Jan 2018 - in some CLASP files, these fields have more characters in the flexi than the 10 allowed in EDM definitions, it becomes
        'problematic. Prefere to ignore these fields instead of precipying customer to change his flexiacczzz format. internal warning will appear instead.
        'Enough to have his flexi acc zzz working
        Map(Function(f) f.ExpiringAccNumber).Optional
        ' Each account identity and descriptive member is made optional one by one. A column added
        ' to Account later stays required until a matching line is added here.
        Map(Function(f) f.CedantName).Optional
        Map(Function(f) f.AccCurrency).Optional
        ' The five numbered user-defined members and the flexi member that follows are independent
        ' optional columns. A file may carry any subset of them.
        Map(Function(f) f.AccUserDef1).Optional
        Map(Function(f) f.AccUserDef2).Optional
        Map(Function(f) f.AccUserDef3).Optional
        Map(Function(f) f.AccUserDef4).Optional
        Map(Function(f) f.AccUserDef5).Optional
        Map(Function(f) f.FlexiAccZZZ).Optional
        ' AccPeril closes the text members of the account block. From the next line on, the
        ' existing note says the numeric members are nullable, so a missing column leaves them as
        ' Nothing rather than zero.
        Map(Function(f) f.AccPeril).Optional

        'mods now containing Nullables read directly from the OED SQLite dbs, every Integer is Nullable(Of Integer), every Double is Nullable(Of Double)
        Map(Function(f) f.PortNumber).Optional
        ' Account deductibles come in six coverage groups: Building, Other, Contents, BI, PD and
        ' All. Each group has five members in one fixed order: code, type, amount, minimum and
        ' maximum. A new group needs all five lines, or the members left out stay required.
        Map(Function(f) f.AccDedCode1Building).Optional
        Map(Function(f) f.AccDedType1Building).Optional
        Map(Function(f) f.AccDed1Building).Optional
        Map(Function(f) f.AccMinDed1Building).Optional
        Map(Function(f) f.AccMaxDed1Building).Optional
        Map(Function(f) f.AccDedCode2Other).Optional
        Map(Function(f) f.AccDedType2Other).Optional
        Map(Function(f) f.AccDed2Other).Optional
        Map(Function(f) f.AccMinDed2Other).Optional
        Map(Function(f) f.AccMaxDed2Other).Optional
        Map(Function(f) f.AccDedCode3Contents).Optional
        Map(Function(f) f.AccDedType3Contents).Optional
        Map(Function(f) f.AccDed3Contents).Optional
        Map(Function(f) f.AccMinDed3Contents).Optional
        Map(Function(f) f.AccMaxDed3Contents).Optional
        Map(Function(f) f.AccDedCode4BI).Optional
        Map(Function(f) f.AccDedType4BI).Optional
        Map(Function(f) f.AccDed4BI).Optional
        Map(Function(f) f.AccMinDed4BI).Optional
        Map(Function(f) f.AccMaxDed4BI).Optional
        Map(Function(f) f.AccDedCode5PD).Optional
        Map(Function(f) f.AccDedType5PD).Optional
        Map(Function(f) f.AccDed5PD).Optional
        Map(Function(f) f.AccMinDed5PD).Optional
        Map(Function(f) f.AccMaxDed5PD).Optional
        Map(Function(f) f.AccDedCode6All).Optional
        Map(Function(f) f.AccDedType6All).Optional
        Map(Function(f) f.AccDed6All).Optional
        Map(Function(f) f.AccMinDed6All).Optional
        Map(Function(f) f.AccMaxDed6All).Optional
        ' Account limits use the same six groups with three members each (code, type and amount)
        ' and no minimum or maximum. That gives eighteen lines here against thirty for
        ' deductibles.
        Map(Function(f) f.AccLimitCode1Building).Optional
        Map(Function(f) f.AccLimitType1Building).Optional
        Map(Function(f) f.AccLimit1Building).Optional
        Map(Function(f) f.AccLimitCode2Other).Optional
        Map(Function(f) f.AccLimitType2Other).Optional
        Map(Function(f) f.AccLimit2Other).Optional
        Map(Function(f) f.AccLimitCode3Contents).Optional
        Map(Function(f) f.AccLimitType3Contents).Optional
        Map(Function(f) f.AccLimit3Contents).Optional
        Map(Function(f) f.AccLimitCode4BI).Optional
        Map(Function(f) f.AccLimitType4BI).Optional
        Map(Function(f) f.AccLimit4BI).Optional
        Map(Function(f) f.AccLimitCode5PD).Optional
        Map(Function(f) f.AccLimitType5PD).Optional
        Map(Function(f) f.AccLimit5PD).Optional
        Map(Function(f) f.AccLimitCode6All).Optional
        Map(Function(f) f.AccLimitType6All).Optional
        Map(Function(f) f.AccLimit6All).Optional
        ' The list now names policy members of the same Account type. Account and policy columns
        ' therefore land in one record, and a file may hold either kind or both.
        Map(Function(f) f.PolInceptionDate).Optional
        Map(Function(f) f.PolExpiryDate).Optional
        Map(Function(f) f.PolGrossPremium).Optional
        Map(Function(f) f.PolTax).Optional
        Map(Function(f) f.PolBrokerage).Optional
        Map(Function(f) f.PolNetPremium).Optional
        ' Layer number, participation, limit and attachment are independent optional columns.
        ' Nothing here ties them together, so a row may supply some and not others.
        Map(Function(f) f.LayerNumber).Optional
        Map(Function(f) f.LayerParticipation).Optional
        Map(Function(f) f.LayerLimit).Optional
        Map(Function(f) f.LayerAttachment).Optional
        Map(Function(f) f.HoursClause).Optional
        ' Policy deductibles and limits repeat the account pattern under the Pol prefix: six
        ' groups, five deductible members and three limit members each, in the same order.
        Map(Function(f) f.PolDedCode1Building).Optional
        Map(Function(f) f.PolDedType1Building).Optional
        Map(Function(f) f.PolDed1Building).Optional
        Map(Function(f) f.PolMinDed1Building).Optional
        Map(Function(f) f.PolMaxDed1Building).Optional
        Map(Function(f) f.PolDedCode2Other).Optional
        Map(Function(f) f.PolDedType2Other).Optional
        Map(Function(f) f.PolDed2Other).Optional
        Map(Function(f) f.PolMinDed2Other).Optional
        Map(Function(f) f.PolMaxDed2Other).Optional
        Map(Function(f) f.PolDedCode3Contents).Optional
        Map(Function(f) f.PolDedType3Contents).Optional
        Map(Function(f) f.PolDed3Contents).Optional
        Map(Function(f) f.PolMinDed3Contents).Optional
        Map(Function(f) f.PolMaxDed3Contents).Optional
        Map(Function(f) f.PolDedCode4BI).Optional
        Map(Function(f) f.PolDedType4BI).Optional
        Map(Function(f) f.PolDed4BI).Optional
        Map(Function(f) f.PolMinDed4BI).Optional
        Map(Function(f) f.PolMaxDed4BI).Optional
        Map(Function(f) f.PolDedCode5PD).Optional
        Map(Function(f) f.PolDedType5PD).Optional
        Map(Function(f) f.PolDed5PD).Optional
        Map(Function(f) f.PolMinDed5PD).Optional
        Map(Function(f) f.PolMaxDed5PD).Optional
        Map(Function(f) f.PolDedCode6All).Optional
        Map(Function(f) f.PolDedType6All).Optional
        Map(Function(f) f.PolDed6All).Optional
        Map(Function(f) f.PolMinDed6All).Optional
        Map(Function(f) f.PolMaxDed6All).Optional
        Map(Function(f) f.PolLimitCode1Building).Optional
        Map(Function(f) f.PolLimitType1Building).Optional
        Map(Function(f) f.PolLimit1Building).Optional
        Map(Function(f) f.PolLimitCode2Other).Optional
        Map(Function(f) f.PolLimitType2Other).Optional
        Map(Function(f) f.PolLimit2Other).Optional
        Map(Function(f) f.PolLimitCode3Contents).Optional
        Map(Function(f) f.PolLimitType3Contents).Optional
        Map(Function(f) f.PolLimit3Contents).Optional
        Map(Function(f) f.PolLimitCode4BI).Optional
        Map(Function(f) f.PolLimitType4BI).Optional
        Map(Function(f) f.PolLimit4BI).Optional
        Map(Function(f) f.PolLimitCode5PD).Optional
        Map(Function(f) f.PolLimitType5PD).Optional
        Map(Function(f) f.PolLimit5PD).Optional
        Map(Function(f) f.PolLimitCode6All).Optional
        Map(Function(f) f.PolLimitType6All).Optional
        Map(Function(f) f.PolLimit6All).Optional

        ' Step-function members are optional too, so rows with no step columns load with these
        ' members unset.
        Map(Function(f) f.StepTriggerType).Optional
        Map(Function(f) f.StepNumber).Optional
        Map(Function(f) f.PayOutType).Optional
        Map(Function(f) f.TriggerType).Optional
        ' Building, Contents and BuildingContents each have six members: trigger start, trigger
        ' end, deductible, payout start, payout end and payout limit. That makes the eighteen
        ' lines down to PayOutLimitBuildingContents.
        Map(Function(f) f.TriggerBuildingStart).Optional
        Map(Function(f) f.TriggerBuildingEnd).Optional
        Map(Function(f) f.DeductibleBuilding).Optional
        Map(Function(f) f.PayOutBuildingStart).Optional
        Map(Function(f) f.PayOutBuildingEnd).Optional
        Map(Function(f) f.PayOutLimitBuilding).Optional
        Map(Function(f) f.TriggerContentsStart).Optional
        Map(Function(f) f.TriggerContentsEnd).Optional
        Map(Function(f) f.DeductibleContents).Optional
        Map(Function(f) f.PayOutContentsStart).Optional
        Map(Function(f) f.PayOutContentsEnd).Optional
        Map(Function(f) f.PayOutLimitContents).Optional
        Map(Function(f) f.TriggerBuildingContentsStart).Optional
        Map(Function(f) f.TriggerBuildingContentsEnd).Optional
        Map(Function(f) f.DeductibleBuildingContents).Optional
        Map(Function(f) f.PayOutBuildingContentsStart).Optional
        Map(Function(f) f.PayOutBuildingContentsEnd).Optional
        Map(Function(f) f.PayOutLimitBuildingContents).Optional
        ' The extra-expense, debris-removal, minimum TIV and scale-factor members sit outside the
        ' three coverage groups. Each is its own optional column.
        Map(Function(f) f.ExtraExpenseFactor).Optional
        Map(Function(f) f.ExtraExpenseLimit).Optional
        Map(Function(f) f.DebrisRemovalFactor).Optional
        Map(Function(f) f.MinimumTIV).Optional
        Map(Function(f) f.ScaleFactor).Optional
        Map(Function(f) f.IsLimitAtDamage).Optional 'redundant with schedule entry

        'then Conditions
        Map(Function(f) f.CondNumber).Optional
        ' Condition members come next, first the identifying ones (number, name, priority and
        ' peril), then the same six-group deductible and limit layout used for accounts and
        ' policies, under the Cond prefix.
        Map(Function(f) f.CondName).Optional
        Map(Function(f) f.CondPriority).Optional
        Map(Function(f) f.CondPeril).Optional
        ' Condition deductibles keep the fixed order of code, type, amount, minimum and maximum
        ' for each of the six groups, matching the account and policy blocks.
        Map(Function(f) f.CondDedCode1Building).Optional
        Map(Function(f) f.CondDedType1Building).Optional
        Map(Function(f) f.CondDed1Building).Optional
        Map(Function(f) f.CondMinDed1Building).Optional
        Map(Function(f) f.CondMaxDed1Building).Optional
        Map(Function(f) f.CondDedCode2Other).Optional
        Map(Function(f) f.CondDedType2Other).Optional
        Map(Function(f) f.CondDed2Other).Optional
        Map(Function(f) f.CondMinDed2Other).Optional
        Map(Function(f) f.CondMaxDed2Other).Optional
        Map(Function(f) f.CondDedCode3Contents).Optional
        Map(Function(f) f.CondDedType3Contents).Optional
        Map(Function(f) f.CondDed3Contents).Optional
        Map(Function(f) f.CondMinDed3Contents).Optional
        Map(Function(f) f.CondMaxDed3Contents).Optional
        Map(Function(f) f.CondDedCode4BI).Optional
        Map(Function(f) f.CondDedType4BI).Optional
        Map(Function(f) f.CondDed4BI).Optional
        Map(Function(f) f.CondMinDed4BI).Optional
        Map(Function(f) f.CondMaxDed4BI).Optional
        Map(Function(f) f.CondDedCode5PD).Optional
        Map(Function(f) f.CondDedType5PD).Optional
        Map(Function(f) f.CondDed5PD).Optional
        Map(Function(f) f.CondMinDed5PD).Optional
        Map(Function(f) f.CondMaxDed5PD).Optional
        Map(Function(f) f.CondDedCode6All).Optional
        Map(Function(f) f.CondDedType6All).Optional
        Map(Function(f) f.CondDed6All).Optional
        Map(Function(f) f.CondMinDed6All).Optional
        Map(Function(f) f.CondMaxDed6All).Optional
        ' Condition limits carry code, type and amount for each group and have no minimum or
        ' maximum.
        Map(Function(f) f.CondLimitCode1Building).Optional
        Map(Function(f) f.CondLimitType1Building).Optional
        Map(Function(f) f.CondLimit1Building).Optional
        Map(Function(f) f.CondLimitCode2Other).Optional
        Map(Function(f) f.CondLimitType2Other).Optional
        Map(Function(f) f.CondLimit2Other).Optional
        Map(Function(f) f.CondLimitCode3Contents).Optional
        Map(Function(f) f.CondLimitType3Contents).Optional
        Map(Function(f) f.CondLimit3Contents).Optional
        Map(Function(f) f.CondLimitCode4BI).Optional
        Map(Function(f) f.CondLimitType4BI).Optional
        Map(Function(f) f.CondLimit4BI).Optional
        Map(Function(f) f.CondLimitCode5PD).Optional
        Map(Function(f) f.CondLimitType5PD).Optional
        Map(Function(f) f.CondLimit5PD).Optional
        Map(Function(f) f.CondLimitCode6All).Optional
        Map(Function(f) f.CondLimitType6All).Optional
        Map(Function(f) f.CondLimit6All).Optional

        ' PolNumber, PolStatus, ProducerName, Underwriter, BranchName, LOB, ExpiringPolNumber,
        ' PolPerilsCovered and PolPeril are marked optional only in this section. Its other
        ' members were listed above. Map with its default arguments returns the member map that
        ' already exists, so a repeat adds no second column and just sets Optional again.
        Map(Function(f) f.PolNumber).Optional
        Map(Function(f) f.PolStatus).Optional
        Map(Function(f) f.PolInceptionDate).Optional
        Map(Function(f) f.PolExpiryDate).Optional
        Map(Function(f) f.ProducerName).Optional
        Map(Function(f) f.Underwriter).Optional
        Map(Function(f) f.BranchName).Optional
        Map(Function(f) f.LOB).Optional
        Map(Function(f) f.ExpiringPolNumber).Optional
        'sometimes may need to come back to that one
        Map(Function(f) f.PolPerilsCovered).Optional
        ' Premium, tax, brokerage and net premium are separate optional columns. Nothing in this
        ' map derives one from the others or checks that they agree.
        Map(Function(f) f.PolGrossPremium).Optional
        Map(Function(f) f.PolTax).Optional
        Map(Function(f) f.PolBrokerage).Optional
        Map(Function(f) f.PolNetPremium).Optional
        Map(Function(f) f.LayerNumber).Optional
        Map(Function(f) f.LayerParticipation).Optional
        Map(Function(f) f.LayerLimit).Optional
        Map(Function(f) f.LayerAttachment).Optional
        Map(Function(f) f.HoursClause).Optional
        Map(Function(f) f.PolPeril).Optional
        ' The policy deductible and limit lines below match the earlier policy block member for
        ' member, so each still ends up with a single optional column.
        Map(Function(f) f.PolDedCode1Building).Optional
        Map(Function(f) f.PolDedType1Building).Optional
        Map(Function(f) f.PolDed1Building).Optional
        Map(Function(f) f.PolMinDed1Building).Optional
        Map(Function(f) f.PolMaxDed1Building).Optional
        Map(Function(f) f.PolDedCode2Other).Optional
        Map(Function(f) f.PolDedType2Other).Optional
        Map(Function(f) f.PolDed2Other).Optional
        Map(Function(f) f.PolMinDed2Other).Optional
        Map(Function(f) f.PolMaxDed2Other).Optional
        Map(Function(f) f.PolDedCode3Contents).Optional
        Map(Function(f) f.PolDedType3Contents).Optional
        Map(Function(f) f.PolDed3Contents).Optional
        Map(Function(f) f.PolMinDed3Contents).Optional
        Map(Function(f) f.PolMaxDed3Contents).Optional
        Map(Function(f) f.PolDedCode4BI).Optional
        Map(Function(f) f.PolDedType4BI).Optional
        Map(Function(f) f.PolDed4BI).Optional
        Map(Function(f) f.PolMinDed4BI).Optional
        Map(Function(f) f.PolMaxDed4BI).Optional
        Map(Function(f) f.PolDedCode5PD).Optional
        Map(Function(f) f.PolDedType5PD).Optional
        Map(Function(f) f.PolDed5PD).Optional
        Map(Function(f) f.PolMinDed5PD).Optional
        Map(Function(f) f.PolMaxDed5PD).Optional
        Map(Function(f) f.PolDedCode6All).Optional
        Map(Function(f) f.PolDedType6All).Optional
        Map(Function(f) f.PolDed6All).Optional
        Map(Function(f) f.PolMinDed6All).Optional
        Map(Function(f) f.PolMaxDed6All).Optional
        Map(Function(f) f.PolLimitCode1Building).Optional
        Map(Function(f) f.PolLimitType1Building).Optional
        Map(Function(f) f.PolLimit1Building).Optional
        Map(Function(f) f.PolLimitCode2Other).Optional
        Map(Function(f) f.PolLimitType2Other).Optional
        Map(Function(f) f.PolLimit2Other).Optional
        Map(Function(f) f.PolLimitCode3Contents).Optional
        Map(Function(f) f.PolLimitType3Contents).Optional
        Map(Function(f) f.PolLimit3Contents).Optional
        Map(Function(f) f.PolLimitCode4BI).Optional
        Map(Function(f) f.PolLimitType4BI).Optional
        Map(Function(f) f.PolLimit4BI).Optional
        Map(Function(f) f.PolLimitCode5PD).Optional
        Map(Function(f) f.PolLimitType5PD).Optional
        Map(Function(f) f.PolLimit5PD).Optional
        Map(Function(f) f.PolLimitCode6All).Optional
        Map(Function(f) f.PolLimitType6All).Optional
        Map(Function(f) f.PolLimit6All).Optional

        ' StepFunctionName is marked optional only here. The step members after it repeat the
        ' earlier step block and reuse the same member maps.
        Map(Function(f) f.StepFunctionName).Optional
        Map(Function(f) f.StepTriggerType).Optional
        Map(Function(f) f.StepNumber).Optional
        Map(Function(f) f.PayOutType).Optional
        Map(Function(f) f.TriggerType).Optional
        Map(Function(f) f.TriggerBuildingStart).Optional
        Map(Function(f) f.TriggerBuildingEnd).Optional
        Map(Function(f) f.DeductibleBuilding).Optional
        Map(Function(f) f.PayOutBuildingStart).Optional
        Map(Function(f) f.PayOutBuildingEnd).Optional
        Map(Function(f) f.PayOutLimitBuilding).Optional
        Map(Function(f) f.TriggerContentsStart).Optional
        Map(Function(f) f.TriggerContentsEnd).Optional
        Map(Function(f) f.DeductibleContents).Optional
        Map(Function(f) f.PayOutContentsStart).Optional
        Map(Function(f) f.PayOutContentsEnd).Optional
        Map(Function(f) f.PayOutLimitContents).Optional
        Map(Function(f) f.TriggerBuildingContentsStart).Optional
        Map(Function(f) f.TriggerBuildingContentsEnd).Optional
        Map(Function(f) f.DeductibleBuildingContents).Optional
        Map(Function(f) f.PayOutBuildingContentsStart).Optional
        Map(Function(f) f.PayOutBuildingContentsEnd).Optional
        Map(Function(f) f.PayOutLimitBuildingContents).Optional
        Map(Function(f) f.ExtraExpenseFactor).Optional
        Map(Function(f) f.ExtraExpenseLimit).Optional
        Map(Function(f) f.DebrisRemovalFactor).Optional
        Map(Function(f) f.MinimumTIV).Optional
        Map(Function(f) f.ScaleFactor).Optional
        Map(Function(f) f.IsLimitAtDamage).Optional 'redundant with schedule entry


        ' The five policy user-defined members and FlexiPolZZZ appear only in this section. If
        ' they were removed here, those columns would go back to required.
        Map(Function(f) f.PolUserDef1).Optional
        Map(Function(f) f.PolUserDef2).Optional
        Map(Function(f) f.PolUserDef3).Optional
        Map(Function(f) f.PolUserDef4).Optional
        Map(Function(f) f.PolUserDef5).Optional
        Map(Function(f) f.FlexiPolZZZ).Optional
        'then Conditions
        Map(Function(f) f.CondNumber).Optional
        ' This second condition section repeats the earlier one member for member until CondClass.
        ' A repeated line keeps the single existing map for that member.
        Map(Function(f) f.CondName).Optional
        Map(Function(f) f.CondPriority).Optional
        Map(Function(f) f.CondPeril).Optional
        ' The condition deductible lines keep the same six-group, five-member order as the first
        ' condition block, so both blocks name exactly the same members.
        Map(Function(f) f.CondDedCode1Building).Optional
        Map(Function(f) f.CondDedType1Building).Optional
        Map(Function(f) f.CondDed1Building).Optional
        Map(Function(f) f.CondMinDed1Building).Optional
        Map(Function(f) f.CondMaxDed1Building).Optional
        Map(Function(f) f.CondDedCode2Other).Optional
        Map(Function(f) f.CondDedType2Other).Optional
        Map(Function(f) f.CondDed2Other).Optional
        Map(Function(f) f.CondMinDed2Other).Optional
        Map(Function(f) f.CondMaxDed2Other).Optional
        Map(Function(f) f.CondDedCode3Contents).Optional
        Map(Function(f) f.CondDedType3Contents).Optional
        Map(Function(f) f.CondDed3Contents).Optional
        Map(Function(f) f.CondMinDed3Contents).Optional
        Map(Function(f) f.CondMaxDed3Contents).Optional
        Map(Function(f) f.CondDedCode4BI).Optional
        Map(Function(f) f.CondDedType4BI).Optional
        Map(Function(f) f.CondDed4BI).Optional
        Map(Function(f) f.CondMinDed4BI).Optional
        Map(Function(f) f.CondMaxDed4BI).Optional
        Map(Function(f) f.CondDedCode5PD).Optional
        Map(Function(f) f.CondDedType5PD).Optional
        Map(Function(f) f.CondDed5PD).Optional
        Map(Function(f) f.CondMinDed5PD).Optional
        Map(Function(f) f.CondMaxDed5PD).Optional
        Map(Function(f) f.CondDedCode6All).Optional
        Map(Function(f) f.CondDedType6All).Optional
        Map(Function(f) f.CondDed6All).Optional
        Map(Function(f) f.CondMinDed6All).Optional
        Map(Function(f) f.CondMaxDed6All).Optional
        ' The condition limit lines likewise carry code, type and amount for each group and reuse
        ' the maps set above.
        Map(Function(f) f.CondLimitCode1Building).Optional
        Map(Function(f) f.CondLimitType1Building).Optional
        Map(Function(f) f.CondLimit1Building).Optional
        Map(Function(f) f.CondLimitCode2Other).Optional
        Map(Function(f) f.CondLimitType2Other).Optional
        Map(Function(f) f.CondLimit2Other).Optional
        Map(Function(f) f.CondLimitCode3Contents).Optional
        Map(Function(f) f.CondLimitType3Contents).Optional
        Map(Function(f) f.CondLimit3Contents).Optional
        Map(Function(f) f.CondLimitCode4BI).Optional
        Map(Function(f) f.CondLimitType4BI).Optional
        Map(Function(f) f.CondLimit4BI).Optional
        Map(Function(f) f.CondLimitCode5PD).Optional
        Map(Function(f) f.CondLimitType5PD).Optional
        Map(Function(f) f.CondLimit5PD).Optional
        Map(Function(f) f.CondLimitCode6All).Optional
        Map(Function(f) f.CondLimitType6All).Optional
        Map(Function(f) f.CondLimit6All).Optional
        ' CondClass and CondTag are named only in this section. Both are optional, so a condition
        ' row without them still loads.
        Map(Function(f) f.CondClass).Optional
        Map(Function(f) f.CondTag).Optional
        ' OEDVersion is the last optional member. A file without that column still loads, the
        ' member keeps its starting value, and any later use of it has to allow for that.
        Map(Function(f) f.OEDVersion).Optional
    End Sub
End Class
