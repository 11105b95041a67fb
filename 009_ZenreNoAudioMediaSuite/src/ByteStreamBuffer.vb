''' <summary>
''' A FIFO byte queue whose limits are given as durations. The constructor turns the prefetch,
''' maximum and truncate durations into byte counts using the input byte rate, and it requires
''' prefetch &lt; maximum and truncate &lt; maximum. Add appends bytes and ends prefetching once
''' enough have arrived. GetData removes fixed-size chunks. When a partial read leaves more than the
''' maximum in the queue, it drops the oldest bytes down to the truncate size and counts them in
''' DiscardedBytes. Every queue access except DiscardedBytes goes through one lock object.
''' </summary>
Public Class ByteStreamBuffer
	Implements IDisposable

	Private _Name As String
	Private _PrefetchBytes As Integer
	Private _BufferStore As New Queue(Of Byte)
	Private _BufferLock As New Object
	''' <summary>
	''' Starts False, so prefetching only begins after a call to Clear. Add can only turn it off.
	''' </summary>
	Private _Prefetching As Boolean
	Private _MaximumBufferBytes As Integer
	Private _TruncateToBytes As Integer
	Private _DiscardedBytes As UInteger

	Public Sub New(ByVal name As String, ByVal inputBytesPerSecond As Integer, ByVal prefetch As TimeSpan, ByVal maximumBuffer As TimeSpan, ByVal truncateBufferTo As TimeSpan)
		_Name = name
		' For example, 16000 bytes/s with a 0.5 s prefetch gives 8000 bytes.
		_PrefetchBytes = CInt(inputBytesPerSecond * prefetch.TotalSeconds)
		AudioControl.Log.WriteVerbose("{0} - _PrefetchBytes set to {1}", Me.ToString, _PrefetchBytes)
		' TimeSpan.MaxValue means unbounded. It maps straight to Integer.MaxValue because
		' multiplying its TotalSeconds would overflow CInt.
		If maximumBuffer = TimeSpan.MaxValue Then
			_MaximumBufferBytes = Integer.MaxValue
		Else
			_MaximumBufferBytes = CInt(inputBytesPerSecond * maximumBuffer.TotalSeconds)
		End If
		AudioControl.Log.WriteVerbose("{0} - _MaximumBufferBytes set to {1}", Me.ToString, _MaximumBufferBytes)
		If truncateBufferTo = TimeSpan.MaxValue Then
			' One below the maximum, so an unbounded truncate still passes the truncate < maximum
			' check when the maximum is unbounded too.
			_TruncateToBytes = 2147483646 'int.maxvalue -1
		Else
			_TruncateToBytes = CInt(inputBytesPerSecond * truncateBufferTo.TotalSeconds)
		End If
		AudioControl.Log.WriteVerbose("{0} - _TruncateToBytes set to {1}", Me.ToString, _TruncateToBytes)

		' For example, at 16000 B/s a 1 s maximum (16000) over a 0.5 s prefetch (8000) is
		' accepted.
		If _MaximumBufferBytes <= _PrefetchBytes Then
			Throw New ApplicationException(String.Format("{0} - Maximum bytes ({1}) must be greater than prefetch bytes ({2})", name, _MaximumBufferBytes, _PrefetchBytes))
		End If

		If _TruncateToBytes >= _MaximumBufferBytes Then
			Throw New ApplicationException(String.Format("{0} - Truncate bytes ({1}) must be less than maximum bytes ({2})", name, _TruncateToBytes, _MaximumBufferBytes))
		End If
	End Sub

	Public Overrides Function toString() As String
		Return String.Format("ByteStreamBuffer '{0}'", _Name)
	End Function
	Public Sub Clear()
		SyncLock _BufferLock
			_BufferStore.Clear()
			_DiscardedBytes = 0
			_Prefetching = True
		End SyncLock

	End Sub

	Public Sub Add(ByVal data() As Byte)

		SyncLock _BufferLock
			For Each b In data
				_BufferStore.Enqueue(b)
			Next
			If _Prefetching = True Then
				If _BufferStore.Count >= _PrefetchBytes Then
					_Prefetching = False
					AudioControl.Log.WriteVerbose("Prefetching complete - {0} bytes in buffer", _BufferStore.Count)
				End If
			End If
		End SyncLock
	End Sub

	Public ReadOnly Property Prefetching() As Boolean
		Get
			SyncLock _BufferLock
				Return _Prefetching
			End SyncLock
		End Get
	End Property

	Public Function GetAllData() As Byte()
		SyncLock _BufferLock
			' Empties the queue but leaves Prefetching and DiscardedBytes unchanged.
			Dim retBytes() As Byte = _BufferStore.ToArray
			_BufferStore.Clear()
			Return retBytes

		End SyncLock
	End Function

	Public Function GetData(ByVal length As Integer) As Byte()
			SyncLock _BufferLock
			' Zero throws. A negative length takes the Count > length branch and returns an empty
			' array.
			If length = 0 Then Throw New ArgumentOutOfRangeException("length", "Empty buffer requested")
			' An exact match drains the queue without the truncation check. If fewer bytes are
			' queued than requested, the call returns Nothing and leaves the queue as it is.
			If Me._BufferStore.Count = length Then
				Dim retBytes() As Byte = _BufferStore.ToArray
				_BufferStore.Clear()
				Return retBytes
			ElseIf Me._BufferStore.Count > length Then
				
				Dim ret As New List(Of Byte)
				While ret.Count < length
					ret.Add(_BufferStore.Dequeue)
				End While
				' For example, with max 16000 and truncate 8000, reading 1000 of 20000 queued
				' bytes leaves 19000. The loop then drops the 11000 oldest bytes and adds 11000 to
				' DiscardedBytes.
				If Me._BufferStore.Count > _MaximumBufferBytes Then
					AudioControl.Log.WriteWarning("{0} - {1} bytes remaining in buffer ({2} max) - truncating to {3} bytes (and {4} bytes retrieved)", ToString, _BufferStore.Count, _MaximumBufferBytes, _TruncateToBytes, length)
					While _BufferStore.Count > Me._TruncateToBytes
						_BufferStore.Dequeue()
						_DiscardedBytes += 1
					End While
				End If
				Return ret.ToArray
			Else
				'not enuf data
				Return Nothing
			End If

		End SyncLock
	End Function

	Public ReadOnly Property BufferCount() As Integer
		Get
			SyncLock _BufferLock
				Return _BufferStore.Count
			End SyncLock
		End Get
	End Property

	Public ReadOnly Property DiscardedBytes() As UInteger
		Get
			' Read without taking the lock, unlike BufferCount.
			Return _DiscardedBytes
		End Get
	End Property

#Region "IDisposable Support"
	' IDisposable
	Private disposedValue As Boolean = False
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _BufferStore IsNot Nothing Then
					_BufferStore.Clear()
					' Once this is Nothing, any later Add, GetData or Clear throws.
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
