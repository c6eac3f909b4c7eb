Imports System.Globalization
Imports System.IO

Namespace Common6

    Public Module ModGeneral

        Public Function ToRange(value As Integer, min As Integer, max As Integer) As Integer
            Return Math.Min(Math.Max(value, min), max)
        End Function

        ''' <summary>
        ''' Any part of a second rounds up to the next whole second; the Kind is kept.
        ''' </summary>
        Public Function RoundUpToSecond(value As Date) As Date
            Dim rest = value.Ticks Mod TimeSpan.TicksPerSecond
            Return If(rest = 0, value, value.AddTicks(TimeSpan.TicksPerSecond - rest))
        End Function

        Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
            Dim rest = value.Ticks Mod TimeSpan.TicksPerSecond
            Return If(rest = 0, value, value.Add(TimeSpan.FromTicks(TimeSpan.TicksPerSecond - rest)))
        End Function

        Public Function Max(value1 As TimeSpan, value2 As TimeSpan) As TimeSpan
            Return If(value1 > value2, value1, value2)
        End Function

        Public Function Max(value1 As Integer, value2 As Integer) As Integer
            Return Math.Max(value1, value2)
        End Function

        Public Function HasItems(Of T)(list As IEnumerable(Of T)) As Boolean
            Return list IsNot Nothing AndAlso list.Any
        End Function

        Public Function ToInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Enum CheckDirectoryResultsEnum
        Valid
        Invalid
        DoesNotExist
    End Enum

    Public Module ModFileSystem

        ''' <summary>
        ''' A blank or malformed path is Invalid; a folder that is not there is DoesNotExist when
        ''' mustExist is True.
        ''' </summary>
        Public Function CheckDirectoryIsValid(path As String, mustExist As Boolean) As CheckDirectoryResultsEnum
            If String.IsNullOrWhiteSpace(path) OrElse path.IndexOfAny(IO.Path.GetInvalidPathChars) >= 0 Then Return CheckDirectoryResultsEnum.Invalid
            If mustExist AndAlso Not Directory.Exists(path) Then Return CheckDirectoryResultsEnum.DoesNotExist
            Return CheckDirectoryResultsEnum.Valid
        End Function

        Public Function CheckFileExists(path As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(path) AndAlso File.Exists(path)
        End Function

        ''' <summary>
        ''' Deletes a file on a DFS share, where a read-only attribute copied from another replica
        ''' would make File.Delete fail.
        ''' </summary>
        Public Sub DFSDelete(path As String)
            File.SetAttributes(path, FileAttributes.Normal)
            File.Delete(path)
        End Sub

        ''' <summary>
        ''' Replaces each character that a Windows file name cannot hold. Nothing gives an empty name.
        ''' </summary>
        Public Function SanitiseFilename(text As String, replacement As String) As String
            Dim sb As New Text.StringBuilder
            For Each c In If(text, "")
                sb.Append(If(AscW(c) < 32 OrElse "<>:""/\|?*".Contains(c), replacement, c))
            Next
            Return sb.ToString
        End Function

    End Module

End Namespace
