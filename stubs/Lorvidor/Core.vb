' Stands in for the maker's library Lorvidor.Core, which can't be had: logging to the console, a file
' copy that tries again, the folder and path helpers (handed on to System.IO) and the String
' extension Left, with only the members AutoStoreReader calls.
Imports System.Runtime.CompilerServices

Namespace Core.Diagnostics

    Public Class Log

        Public Enum Types
            Debug
            Information
            Warning
            Alert
            [Error]
        End Enum

        Public Enum Levels
            Priority_One
            Priority_Two
            Priority_Three
        End Enum

        ''' <summary>A text with named values appended, written on one line.</summary>
        Public Class Message

            Private ReadOnly _text As New Text.StringBuilder

            Public Sub New(text As String)
                _text.Append(text)
            End Sub

            Public Function Append(name As String, value As String) As Message
                _text.Append($" | {name}: {value}")
                Return Me
            End Function

            Public Overrides Function ToString() As String
                Return _text.ToString()
            End Function

        End Class

        Public Sub Log(message As Message, type As Types, level As Levels)
            Console.WriteLine($"{Date.Now:yyyy-MM-dd HH:mm:ss} {type.ToString().ToUpperInvariant()} ({level}) {message}")
        End Sub

        Public Sub Debug(message As Message)
            Log(message, Types.Debug, Levels.Priority_Three)
        End Sub

        Public Sub Information(message As Message)
            Log(message, Types.Information, Levels.Priority_Two)
        End Sub

        Public Sub Warning(message As Message)
            Log(message, Types.Warning, Levels.Priority_Two)
        End Sub

        Public Sub Alert(message As Message)
            Log(message, Types.Alert, Levels.Priority_One)
        End Sub

        Public Sub [Error](message As Message, exception As Exception)
            Log(message.Append("exception", $"{exception.GetType().Name}: {exception.Message}"), Types.Error, Levels.Priority_One)
        End Sub

    End Class

End Namespace

Namespace Core.IO

    Public NotInheritable Class File

        ''' <summary>
        ''' Copies the file, trying again up to the number of attempts, and logs a failure.
        ''' Returns whether it copied.
        ''' </summary>
        Public Shared Function Copy(log As Diagnostics.Log, source As String, destination As String, attempts As Integer) As Boolean
            For attempt = 1 To attempts
                Try
                    System.IO.File.Copy(source, destination, True)
                    Return True
                Catch ex As Exception
                    If attempt = attempts Then
                        log.Error(New Diagnostics.Log.Message("File copy failed").Append("source", source).Append("destination", destination).Append("attempts", attempts.ToString()), ex)
                    Else
                        Threading.Thread.Sleep(100)
                    End If
                End Try
            Next
            Return False
        End Function

    End Class

    Public NotInheritable Class Directory

        Public Shared Function Exists(path As String) As Boolean
            Return System.IO.Directory.Exists(path)
        End Function

        Public Shared Function GetDirectories(path As String) As String()
            Return System.IO.Directory.GetDirectories(path)
        End Function

        Public Shared Sub Delete(path As String, recursive As Boolean)
            System.IO.Directory.Delete(path, recursive)
        End Sub

    End Class

    Public NotInheritable Class Path

        Public Shared Function GetFileNameWithoutExtension(path As String) As String
            Return System.IO.Path.GetFileNameWithoutExtension(path)
        End Function

    End Class

End Namespace

Namespace Core

    Public Module StringExtensions

        ''' <summary>The first length characters, or the whole string when it is shorter.</summary>
        <Extension>
        Public Function Left(value As String, length As Integer) As String
            Return If(value.Length > length, value.Substring(0, length), value)
        End Function

    End Module

End Namespace
