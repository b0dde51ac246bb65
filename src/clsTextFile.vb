Imports System.IO

''' <summary>
''' A text file in the ANSI code page (Encoding.Default), read and written a line at a time for
''' clsINIFile. Position and ReadLinePos are byte offsets into the file, so a section header found
''' once can be read again from the same place. Lines end in CR LF when written; LF alone is also read
''' as a line end.
''' </summary>
Public Class clsTextFile

    Public Enum iTXTFileTypeConstants
        TXT_FILETYPE_ANSI = 0
    End Enum

    Private m_szFullPath As String
    Private m_oStream As FileStream = Nothing
    Private m_lReadLinePos As Long = 0

    Public Sub New(ByVal szFullPath As String)
        m_szFullPath = szFullPath
    End Sub

    Public ReadOnly Property FullPath() As String
        Get
            Return m_szFullPath
        End Get
    End Property

    Public ReadOnly Property IsFileExist() As Boolean
        Get
            Return File.Exists(m_szFullPath)
        End Get
    End Property

    Public ReadOnly Property IsOpenFile() As Boolean
        Get
            Return Not (m_oStream Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Opens the file for reading from its start; an open file is opened again. False when the
    ''' file is missing or cannot be read.
    ''' </summary>
    Public Function OpenFile() As Boolean
        CloseFile()
        Try
            m_oStream = New FileStream(m_szFullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
        Catch ex As Exception
            m_oStream = Nothing
        End Try
        m_lReadLinePos = 0
        Return IsOpenFile
    End Function

    Public Sub CloseFile()
        If Not (m_oStream Is Nothing) Then
            m_oStream.Dispose()
            m_oStream = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Byte offset of the next ReadLine. Reads 0 and ignores a set while the file is closed.
    ''' </summary>
    Public Property Position() As Long
        Get
            If (m_oStream Is Nothing) Then Return 0
            Return m_oStream.Position
        End Get
        Set(ByVal lValue As Long)
            If Not (m_oStream Is Nothing) Then m_oStream.Position = lValue
        End Set
    End Property

    ''' <summary>
    ''' Byte offset of the start of the line that ReadLine read last.
    ''' </summary>
    Public ReadOnly Property ReadLinePos() As Long
        Get
            Return m_lReadLinePos
        End Get
    End Property

    ''' <summary>
    ''' Reads the next line without its line end. False at the end of the file or when it is not
    ''' open for reading.
    ''' </summary>
    Public Function ReadLine(ByRef szLine As String) As Boolean
        Dim oBytes As New MemoryStream
        Dim iByte As Integer

        If (m_oStream Is Nothing) OrElse Not (m_oStream.CanRead) Then Return False
        Dim lLinePos As Long = m_oStream.Position
        iByte = m_oStream.ReadByte()
        If (iByte = -1) Then Return False
        Do Until (iByte = -1) OrElse (iByte = 10)
            oBytes.WriteByte(CByte(iByte))
            iByte = m_oStream.ReadByte()
        Loop
        If (oBytes.Length > 0) AndAlso (oBytes.GetBuffer()(oBytes.Length - 1) = 13) Then oBytes.SetLength(oBytes.Length - 1)
        szLine = System.Text.Encoding.Default.GetString(oBytes.ToArray())
        m_lReadLinePos = lLinePos
        Return True
    End Function

    ''' <summary>
    ''' Creates the file empty, replacing any file of that name, and opens it for reading.
    ''' </summary>
    Public Function CreateFile(ByVal iFileType As iTXTFileTypeConstants) As Boolean
        CloseFile()
        Try
            File.Create(m_szFullPath).Dispose()
        Catch ex As Exception
            Return False
        End Try
        Return OpenFile()
    End Function

    ''' <summary>
    ''' An empty file beside this one, named after it with ".tmp" added, open for writing.
    ''' Nothing when it cannot be created.
    ''' </summary>
    Public Function CreateTempFile() As clsTextFile
        Dim oTempFile As New clsTextFile(m_szFullPath & ".tmp")
        Try
            oTempFile.m_oStream = New FileStream(oTempFile.FullPath, FileMode.Create, FileAccess.Write)
        Catch ex As Exception
            Return Nothing
        End Try
        Return oTempFile
    End Function

    ''' <summary>
    ''' Writes szText and CR LF; Nothing writes an empty line. False when the file is not open for
    ''' writing or the write fails.
    ''' </summary>
    Public Function WriteLine(ByVal szText As String) As Boolean
        Dim bBytes() As Byte = System.Text.Encoding.Default.GetBytes(szText & vbCrLf)
        If (m_oStream Is Nothing) OrElse Not (m_oStream.CanWrite) Then Return False
        Try
            m_oStream.Write(bBytes, 0, bBytes.Length)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Closes this file and moves it onto szNewPath, which it then names. A file already at
    ''' szNewPath is replaced only with bOverwrite.
    ''' </summary>
    Public Function Rename(ByVal szNewPath As String, ByVal bOverwrite As Boolean) As Boolean
        CloseFile()
        Try
            If File.Exists(szNewPath) Then
                If Not (bOverwrite) Then Return False
                File.Delete(szNewPath)
            End If
            File.Move(m_szFullPath, szNewPath)
            m_szFullPath = szNewPath
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class
