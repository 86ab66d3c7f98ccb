' Declares, as Friend WithEvents fields of the form, the controls for three parallel groups of
' tool settings, prefixed TBN, VE and Cove, each with numeric inputs for plunge, feed, RPM,
' step-over, step-down and diameter, plus a save button. The TBN and VE groups also declare rate
' and units combo boxes, a tool number input, and notes, URL and description text boxes. Only
' fields are declared here, so each holds Nothing until an instance is assigned to it. Because
' they are WithEvents, any method whose Handles clause names one of these fields is attached when
' an instance is assigned and detached when the field is reassigned.
Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Friend access lets any code in the same assembly reach these controls directly, so renaming
    ''' a field breaks both those references and every Handles clause that names it.
    ''' </summary>
    Friend WithEvents cmdTBNSave As SButton.CButton
    ''' <summary>
    ''' Label60 through Label92 carry no meaningful names, so the label that belongs to an input can
    ''' be told only from its position in the declarations.
    ''' </summary>
    Friend WithEvents numTBNPlunge As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label60 As System.Windows.Forms.Label
    Friend WithEvents numTBNFeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label61 As System.Windows.Forms.Label
    Friend WithEvents numTBNRPM As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label62 As System.Windows.Forms.Label
    Friend WithEvents Label63 As System.Windows.Forms.Label
    Friend WithEvents numTBNStepOver As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label64 As System.Windows.Forms.Label
    Friend WithEvents numTBNStepDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label65 As System.Windows.Forms.Label
    Friend WithEvents numTBNDiam As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label66 As System.Windows.Forms.Label
    ''' <summary>
    ''' Each group keeps its own rate and units combo boxes as separate fields, so code that reads
    ''' one group's feed or plunge values has to read that same group's combo boxes.
    ''' </summary>
    Friend WithEvents cmbTBNRate As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTBNUnits As System.Windows.Forms.ComboBox
    Friend WithEvents Label67 As System.Windows.Forms.Label
    Friend WithEvents numTBNTool As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label68 As System.Windows.Forms.Label
    Friend WithEvents Label69 As System.Windows.Forms.Label
    Friend WithEvents txtTBNNotes As System.Windows.Forms.TextBox
    Friend WithEvents cmdTBNURL As SButton.CButton
    Friend WithEvents Label70 As System.Windows.Forms.Label
    Friend WithEvents txtTBNURL As System.Windows.Forms.TextBox
    Friend WithEvents txtTBNDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label71 As System.Windows.Forms.Label
    Friend WithEvents Label72 As System.Windows.Forms.Label
    ''' <summary>
    ''' The VE fields repeat the TBN layout one for one, in the same order, except that a delete
    ''' button comes before the save button.
    ''' </summary>
    Friend WithEvents cmdVEDelete As SButton.CButton
    Friend WithEvents cmdVESave As SButton.CButton
    Friend WithEvents numVEPlunge As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label73 As System.Windows.Forms.Label
    Friend WithEvents numVEFeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label74 As System.Windows.Forms.Label
    Friend WithEvents numVERPM As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label75 As System.Windows.Forms.Label
    Friend WithEvents Label76 As System.Windows.Forms.Label
    Friend WithEvents numVEStepOver As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label77 As System.Windows.Forms.Label
    Friend WithEvents numVEStepDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label78 As System.Windows.Forms.Label
    Friend WithEvents numVEDiam As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label79 As System.Windows.Forms.Label
    Friend WithEvents cmbVERate As System.Windows.Forms.ComboBox
    Friend WithEvents cmbVEUnits As System.Windows.Forms.ComboBox
    Friend WithEvents Label80 As System.Windows.Forms.Label
    Friend WithEvents numVETool As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label81 As System.Windows.Forms.Label
    Friend WithEvents Label82 As System.Windows.Forms.Label
    Friend WithEvents txtVENotes As System.Windows.Forms.TextBox
    Friend WithEvents cmdVEURL As SButton.CButton
    Friend WithEvents Label83 As System.Windows.Forms.Label
    Friend WithEvents txtVEURL As System.Windows.Forms.TextBox
    Friend WithEvents txtVEDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label84 As System.Windows.Forms.Label
    Friend WithEvents Label85 As System.Windows.Forms.Label
    ''' <summary>
    ''' The Cove fields keep the VE order of delete and then save, followed by the six numeric
    ''' inputs, each paired with its label.
    ''' </summary>
    Friend WithEvents cmdCoveDelete As SButton.CButton
    Friend WithEvents cmdCoveSave As SButton.CButton
    Friend WithEvents numCovePlunge As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label86 As System.Windows.Forms.Label
    Friend WithEvents numCoveFeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label87 As System.Windows.Forms.Label
    Friend WithEvents numCoveRPM As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label88 As System.Windows.Forms.Label
    Friend WithEvents Label89 As System.Windows.Forms.Label
    Friend WithEvents numCoveStepOver As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label90 As System.Windows.Forms.Label
    Friend WithEvents numCoveStepDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label91 As System.Windows.Forms.Label
    Friend WithEvents numCoveDiam As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label92 As System.Windows.Forms.Label
End Class
