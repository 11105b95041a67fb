''' <summary>
''' Lists RTP audio/video payload type numbers, with bounds for the reserved and dynamic ranges.
''' Opus takes 107 from the dynamic range, and NoValue is UInteger.MaxValue.
''' </summary>
Public Enum RTPAVPProfile As UInteger
	PCMU = 0
	_1016 = 1
	G721 = 2
	GSM = 3
	G723 = 4
	DVI4 = 5
	DVI4alt = 6
	LPC = 7
	PCMA = 8	'G711
       G722 = 9    'G722
	L16 = 10
       L16alt = 11
       QCELP = 12
	CN = 13
	MPA = 14
	G728 = 15
	DVI4alt2 = 16
	DVI4alt3 = 17
	G729 = 18
	reserved = 19
	CellB = 25
	JPEG = 26
	nv = 28
	H261 = 31
	MPV = 32
	MP2T = 33
	H263 = 34
	reservedRange1Start = 72
	reserverRange1End = 76
	DynamicStart = 96
       Opus = 107
	DynamicEnd = 127

	NoValue = 4294967295

End Enum
