''' <summary>
''' Holds the input device, level and type settings for music on hold, along with jitter and buffer
''' sizes and limits, plus a delegate that looks them up by item key.
''' </summary>
Public Structure MohParameters
	Public WaveIn As String
	Public WaveInChannel As Integer
	Public InputLevel As Single
	Public InputType As Integer
	Public JitterPrefetch As Integer
	Public JitterMax As Integer
	Public Buffer As Integer
	Public BufferPrefetch As Integer
	Public BufferMax As Integer
	Public BufferTruncate As Integer

	Public Delegate Function GetMohParameters(ByVal itemKey As String) As MohParameters
End Structure
