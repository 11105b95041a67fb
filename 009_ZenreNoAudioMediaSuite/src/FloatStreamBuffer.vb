''' <summary>
''' First-in, first-out queue of float audio samples. Add appends whole arrays, and GetData removes
''' exactly the requested number from the front, so callers can re-chunk incoming audio into
''' fixed-size blocks.
''' </summary>
Public Class FloatStreamBuffer
	Implements IDisposable

	Private _BufferStore As New Queue(Of Single)


	Public Sub Clear()
		_BufferStore.Clear()
	End Sub

	Public Sub Add(ByVal data() As Single)
		For Each Sample As Single In data
			_BufferStore.Enqueue(Sample)
		Next
	End Sub

	Public ReadOnly Property Samples() As Integer
		Get
			Return _BufferStore.Count
		End Get
	End Property

	''' <summary>
	''' A length of zero throws. If fewer samples are queued than requested, the method returns
	''' Nothing and leaves the queue untouched, so the caller can wait for more. When the counts are
	''' equal, the whole queue is taken in one copy.
	''' </summary>
	Public Function GetData(ByVal length As Integer) As Single()
		If length = 0 Then
			Throw New ArgumentOutOfRangeException("length", "Empty buffer requested")
		Else
			If _BufferStore.Count = length Then
				Dim Data() As Single = _BufferStore.ToArray
				_BufferStore.Clear()

				Return Data
			ElseIf _BufferStore.Count > length Then
				Dim Data As New List(Of Single)

				While Data.Count < length AndAlso _BufferStore.Count > 0
					Data.Add(_BufferStore.Dequeue)
				End While

                AudioControl.Log.WriteVerbose("{0} - {1} more samples waiting in RTP in stream buffer", ToString, _BufferStore.Count)

				Return Data.ToArray
			Else
				Return Nothing
			End If
		End If
	End Function

#Region "IDisposable Support"
	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _BufferStore Is Nothing = False Then
					_BufferStore.Clear()
					_BufferStore = Nothing
				End If

			End If

		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
