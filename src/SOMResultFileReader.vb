' Reads a space-separated text file one line per call, and can count the remaining non-empty
' lines. The file is opened read-only while still letting others read it, and the stream stays
' open until Dispose.
Option Strict On
Option Explicit On

Imports System.IO

Public Class SOMResultFileReader
    Implements IDisposable

#Region "Fields"
    Private mFullFileName As String
    Private mStreamReader As StreamReader

#End Region

#Region "Constructor"
    Public Sub New(vFullFileName As String, vFileMode As FileMode)
        mFullFileName = vFullFileName
        mStreamReader = New StreamReader(File.Open(vFullFileName, vFileMode, FileAccess.Read, FileShare.Read))
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So para detectar llamadas redundantes

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mStreamReader IsNot Nothing Then
                    mStreamReader.Close()
                    mStreamReader.Dispose()
                    mStreamReader = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic agrega este código para implementar correctamente el patrón descartable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambie este código. Coloque el código de limpieza en Dispose (bDisposing As Boolean) arriba.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Splits the next line on single spaces, so two spaces in a row yield an empty entry. Callers
    ''' must stop after the last line, because ReadLine then returns Nothing.
    ''' </summary>
    Public Function ReadNextValue() As String()
        Dim NextLine As String = mStreamReader.ReadLine
        Dim RowValues() As String = NextLine.Split(" "c)
        Return RowValues
    End Function

    ''' <summary>
    ''' Reads everything left in the stream, so later ReadNextValue calls find no lines. Lines are
    ''' split on Environment.NewLine and empty ones are dropped, so "a", a blank line and "b" count
    ''' as 2.
    ''' </summary>
    Public Function CountValue() As Integer
        Dim Content As String = mStreamReader.ReadToEnd()
        Dim RowValues() As String = Content.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Return RowValues.Length
    End Function
#End Region

End Class
