''' <summary>
''' Five email kinds: an expiry warning, an invalid card, and three decline cases.
''' </summary>
Public Enum ZtEmailType
	CcExpiryWarning
	CcDeclined
	CcInvalidCard
	PpDeclined
	EWayDeclined
End Enum
