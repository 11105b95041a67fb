''' <summary>
''' Mixes audio by adding the queued buffers together sample by sample. The result is as long as the
''' longest buffer, shorter buffers contribute only to its leading samples, and the sums are neither
''' scaled nor clipped. GetMix returns Nothing when no buffer is queued.
''' </summary>
Public Class Mixer
	Implements IDisposable

	Private _Buffers As New List(Of Single())

	Public Sub ClearBuffers()
		_Buffers.Clear()
	End Sub

	Public Sub AddBuffer(ByVal buffer() As Single)
		_Buffers.Add(buffer)
	End Sub

	Public Function GetMix() As Single()
		If _Buffers.Count = 0 Then
			Return Nothing
		Else

			Dim Mix As New List(Of Single)

			For Each Buf() As Single In _Buffers
				Dim SampleNum As Integer = 0

				For Each Sample As Single In Buf
					' Extends the mix when this buffer is longer than any buffer before it.
					If SampleNum > Mix.Count - 1 Then
						Mix.Add(Sample)
					Else
						Mix(SampleNum) += Sample
					End If

					SampleNum += 1
				Next

			Next

			Return Mix.ToArray

		End If
	End Function

#Region "IDisposable Support"
	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _Buffers Is Nothing = False Then
					_Buffers.Clear()
					_Buffers = Nothing
				End If

			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
