''' <summary>
''' Five message categories that separate service, checking, payment and DbUpdate messages from
''' errors.
''' </summary>
Public Enum ZtMessageTypes
	[Service]
	Checking
	Payment
	DbUpdate
	ZtError
End Enum
