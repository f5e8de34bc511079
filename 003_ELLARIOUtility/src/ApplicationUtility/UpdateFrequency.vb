' Lists how often update checks may run, from never to monthly.
Namespace ApplicationUtility
	Public Enum UpdateFrequency
		Never
		Always
		Daily
		Weekly
		Monthly
	End Enum
End Namespace
