' PIC programmer hardware choices, each labelled for display by its Description.
Imports System.ComponentModel

Public Enum PicProgrammerTools
	<Description("ICD3")>Icd3
	<Description("PICkit2")>PicKit2
	<Description("PICkit3")>PicKit3
	<Description("USBProg(2)")>UsbProg
End Enum
