' Builds a one-row DataTable that describes the tool currently being edited on the form, so the
' tool can be stored or passed on as a single record. The form's ToolType code chooses which group
' of numeric and combo controls supplies the cutting values, and each value is turned into a
' string. The row also carries the form's current toolbox, toolset and tool name, so those members
' and ToolType must be set before the call. Parameters that a tool type does not use stay empty,
' and any exception returns Nothing instead of a table.
Imports System.Data
Imports Microsoft.VisualBasic

Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gives the three library levels, toolbox, toolset and tool, the fixed numbers 0, 1 and 2.
    ''' </summary>
    Private Enum STRINGTYPE
        Toolbox = 0
        Toolset = 1
        Tool = 2
    End Enum

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Returns Nothing if reading a control or building the table throws, so callers must check for
    ''' Nothing before using the result.
    ''' </summary>
    Private Function CreateToolData() As DataTable

        Try

            ' Every local starts as Nothing, and each Select branch fills only the fields its tool
            ' type uses. If ToolType matches no case, all fifteen stay Nothing and only the first
            ' four columns get values.
            Dim ToolNumberT, DiameterT, StepDownT, StepOverT, FeedRateT, PlungeRateT, RPMT, UnitT, RateUnitT, RadiusT, CutLengthT, AngleT, VHeightT, VWidthT, CoveRadiusT As String

            ' NumericUpDown.Value is a Decimal, so ToString follows the current culture's decimal
            ' separator. Combo selections are stored as their index, and an index of "-1" means
            ' nothing is selected.
            Select Case ToolType

                ' Flat and ball-nose tools fill only the nine values that every type shares. For a
                ' flat tool, the angle, radius, cut length, both V sizes and the cove radius stay
                ' empty.
                Case "F"
                    ToolNumberT = numFlatTool.Value.ToString
                    UnitT = cmbFlatUnits.SelectedIndex.ToString
                    RateUnitT = cmbFlatRate.SelectedIndex.ToString
                    DiameterT = numFlatDiam.Value.ToString
                    StepDownT = numFlatStepDown.Value.ToString
                    StepOverT = numFlatStepOver.Value.ToString
                    FeedRateT = numFlatFeed.Value.ToString
                    PlungeRateT = numFlatPlunge.Value.ToString
                    RPMT = numFlatRPM.Value.ToString

                Case "B"
                    ToolNumberT = numBNTool.Value.ToString
                    UnitT = cmbBNUnits.SelectedIndex.ToString
                    RateUnitT = cmbBNRate.SelectedIndex.ToString
                    DiameterT = numBNDiam.Value.ToString
                    StepDownT = numBNStepDown.Value.ToString
                    StepOverT = numBNStepOver.Value.ToString
                    FeedRateT = numBNFeed.Value.ToString
                    PlungeRateT = numBNPlunge.Value.ToString
                    RPMT = numBNRPM.Value.ToString

                ' A bowl tool also fills the "radius" column.
                Case "BO"
                    ToolNumberT = numBowlTool.Value.ToString
                    UnitT = cmbBowlUnits.SelectedIndex.ToString
                    RateUnitT = cmbBowlRate.SelectedIndex.ToString
                    DiameterT = numBowlDiam.Value.ToString
                    StepDownT = numBowlStepDown.Value.ToString
                    StepOverT = numBowlStepOver.Value.ToString
                    FeedRateT = numBowlFeed.Value.ToString
                    PlungeRateT = numBowlPlunge.Value.ToString
                    RPMT = numBowlRPM.Value.ToString
                    RadiusT = numBowlRadius.Value.ToString

                ' A V-carve tool adds an angle and a height but no width.
                Case "VC"
                    ToolNumberT = numVCTool.Value.ToString
                    UnitT = cmbVCUnits.SelectedIndex.ToString
                    RateUnitT = cmbVCRate.SelectedIndex.ToString
                    DiameterT = numVCDiam.Value.ToString
                    StepDownT = numVCStepDown.Value.ToString
                    StepOverT = numVCStepOver.Value.ToString
                    FeedRateT = numVCFeed.Value.ToString
                    PlungeRateT = numVCPlunge.Value.ToString
                    RPMT = numVCRPM.Value.ToString
                    AngleT = numVCAngle.Value.ToString
                    VHeightT = numVCHeight.Value.ToString

                ' Only this type fills "cutlength". It also fills both angle and radius.
                Case "TBN"
                    ToolNumberT = numTBNTool.Value.ToString
                    UnitT = cmbTBNUnits.SelectedIndex.ToString
                    RateUnitT = cmbTBNRate.SelectedIndex.ToString
                    DiameterT = numTBNDiam.Value.ToString
                    StepDownT = numTBNStepDown.Value.ToString
                    StepOverT = numTBNStepOver.Value.ToString
                    FeedRateT = numTBNFeed.Value.ToString
                    PlungeRateT = numTBNPlunge.Value.ToString
                    RPMT = numTBNRPM.Value.ToString
                    AngleT = numTBNAngle.Value.ToString
                    RadiusT = numTBNRadius.Value.ToString
                    CutLengthT = numTBNCutLength.Value.ToString

                ' A V-engrave tool is the only type that fills "vwidth".
                Case "VE"
                    ToolNumberT = numVETool.Value.ToString
                    UnitT = cmbVEUnits.SelectedIndex.ToString
                    RateUnitT = cmbVERate.SelectedIndex.ToString
                    DiameterT = numVEDiam.Value.ToString
                    StepDownT = numVEStepDown.Value.ToString
                    StepOverT = numVEStepOver.Value.ToString
                    FeedRateT = numVEFeed.Value.ToString
                    PlungeRateT = numVEPlunge.Value.ToString
                    RPMT = numVERPM.Value.ToString
                    AngleT = numVEAngle.Value.ToString
                    VWidthT = numVEWidth.Value.ToString
                    VHeightT = numVEHeight.Value.ToString

                ' A cove tool keeps its radius in CoveRadiusT, which goes to the "cradian" column
                ' and not to "radius".
                Case "CO"
                    ToolNumberT = numCoveTool.Value.ToString
                    UnitT = cmbCoveUnits.SelectedIndex.ToString
                    RateUnitT = cmbCoveRate.SelectedIndex.ToString
                    DiameterT = numCoveDiam.Value.ToString
                    StepDownT = numCoveStepDown.Value.ToString
                    StepOverT = numCoveStepOver.Value.ToString
                    FeedRateT = numCoveFeed.Value.ToString
                    PlungeRateT = numCovePlunge.Value.ToString
                    RPMT = numCoveRPM.Value.ToString
                    CoveRadiusT = numCoveRadius.Value.ToString

            End Select

            ' Columns added by name only are typed String. Their order must match the argument
            ' order of Rows.Add below, because values are placed by position.
            Dim dtTooling As DataTable = New DataTable()
            dtTooling.Columns.Add("toolbox")
            dtTooling.Columns.Add("toolset")
            dtTooling.Columns.Add("tooltype")
            dtTooling.Columns.Add("toolname")
            dtTooling.Columns.Add("toolnumber")
            dtTooling.Columns.Add("diameter")
            dtTooling.Columns.Add("feedrate")
            dtTooling.Columns.Add("stepdown")
            dtTooling.Columns.Add("stepover")
            dtTooling.Columns.Add("rpm")
            dtTooling.Columns.Add("unit")
            dtTooling.Columns.Add("rateunit")
            dtTooling.Columns.Add("plungerate")
            dtTooling.Columns.Add("cutlength")
            dtTooling.Columns.Add("angle")
            dtTooling.Columns.Add("radius")
            dtTooling.Columns.Add("vheight")
            dtTooling.Columns.Add("vwidth")
            dtTooling.Columns.Add("cradian")
            ' A Nothing argument gives that cell the column default, which is DBNull here, so
            ' unused parameters become null cells rather than empty strings.
            dtTooling.Rows.Add(CurrentToolBox, CurrentToolSet, ToolType, CurrentTool, ToolNumberT, DiameterT, FeedRateT, StepDownT, StepOverT, RPMT, UnitT, RateUnitT, PlungeRateT, CutLengthT, AngleT, RadiusT, VHeightT, VWidthT, CoveRadiusT)

            CreateToolData = dtTooling

        Catch
            CreateToolData = Nothing
        End Try
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

End Class
