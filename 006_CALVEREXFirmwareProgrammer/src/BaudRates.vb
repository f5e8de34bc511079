' Serial speed choices, each labelled for display by its Description attribute.
Imports System.ComponentModel

''' <summary>
''' Each member's numeric value is the baud rate itself.
''' </summary>
Public Enum DiagnosticBaudRates
	<Description("19200 (LCU,UDACT)")>B19200 = 19200
	<Description("38400 (MC)")> B38400 = 38400
	<Description("115000 (NCA)")>B115000 = 115000
End Enum

''' <summary>
''' These members keep the default values 0, 1 and 2, not baud numbers.
''' </summary>
Public Enum BaudRates
	<Description("9600 baud (T1000)")>Baud57600
	<Description("19200 baud (MCC/MCCLC slow)")>Baud19200
	<Description("38400 baud (MCC/MCCLC fast)")> Baud38400
End Enum
