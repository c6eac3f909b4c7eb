Imports System.ComponentModel
Imports System.IO

Namespace Common6

    ''' <summary>
    ''' Passes reads and writes through to another stream and reports the percentage done against a
    ''' length: ReadProgress as bytes are read, WriteProgress as bytes are written. The inner stream
    ''' stays open when this one is disposed unless leaveOpen is False.
    ''' </summary>
    Public Class ReadWriteProgressStream
        Inherits Stream

        ''' <summary>
        ''' Both events carry the percentage done and no user state.
        ''' </summary>
        Public Delegate Sub WriteProgressEventHandler(sender As Object, e As ProgressChangedEventArgs)
        Public Delegate Sub ReadProgressEventHandler(sender As Object, e As ProgressChangedEventArgs)

        Public Event WriteProgress As WriteProgressEventHandler
        Public Event ReadProgress As ReadProgressEventHandler

        Private ReadOnly _stream As Stream
        Private ReadOnly _leaveOpen As Boolean
        ''' <summary>
        ''' The total that percentages are measured against. It is fixed at construction and may
        ''' differ from the inner stream's own length.
        ''' </summary>
        Private ReadOnly _length As Long
        Private _bytesRead As Long
        Private _bytesWritten As Long

        ''' <summary>
        ''' This constructor reads stream.Length, so the inner stream must support Length. It leaves
        ''' the inner stream open on dispose.
        ''' </summary>
        Public Sub New(stream As Stream)
            Me.New(stream, True, stream.Length)
        End Sub

        Public Sub New(stream As Stream, leaveOpen As Boolean, length As Long)
            _stream = stream
            _leaveOpen = leaveOpen
            _length = length
        End Sub

        ''' <summary>
        ''' Integer division, capped at 100. For example, 250 of 1000 gives 25, 1500 of 1000 gives
        ''' 150 and is capped to 100, and a length of 0 or less always gives 100.
        ''' </summary>
        Private Function Percentage(done As Long) As Integer
            Return If(_length <= 0, 100, CInt(Math.Min(done * 100 \ _length, 100)))
        End Function

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Dim n = _stream.Read(buffer, offset, count)
            ' Only the bytes actually returned are counted. A read at the end of the stream
            ' returns 0 and still raises the event with the same percentage.
            _bytesRead += n
            RaiseEvent ReadProgress(Me, New ProgressChangedEventArgs(Percentage(_bytesRead), Nothing))
            Return n
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            _stream.Write(buffer, offset, count)
            ' The count is added only after the inner write returns, so a write that throws is not
            ' counted.
            _bytesWritten += count
            RaiseEvent WriteProgress(Me, New ProgressChangedEventArgs(Percentage(_bytesWritten), Nothing))
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return _stream.CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return _stream.CanSeek
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return _stream.CanWrite
            End Get
        End Property

        ''' <summary>
        ''' Returns the length given at construction, not the inner stream's.
        ''' </summary>
        Public Overrides ReadOnly Property Length As Long
            Get
                Return _length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _stream.Position
            End Get
            Set(value As Long)
                ' Moving the position leaves the byte counters unchanged, so bytes read again
                ' after a seek are counted again.
                _stream.Position = value
            End Set
        End Property

        Public Overrides Sub Flush()
            _stream.Flush()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Return _stream.Seek(offset, origin)
        End Function

        Public Overrides Sub SetLength(value As Long)
            _stream.SetLength(value)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The inner stream is disposed only when it was not left open.
            If disposing AndAlso Not _leaveOpen Then _stream?.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
