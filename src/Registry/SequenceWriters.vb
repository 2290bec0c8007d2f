Imports System.IO
Imports System.Text

Namespace RenroNor.Registry

    ''' <summary>
    ''' A sequence that a registry snapshot is written out to: text, and one entry per value.
    ''' </summary>
    Public Interface ISequenceWriter
        Sub Write(ByVal text As String)
        Sub Write(ByVal name As String, ByVal value As ValueEntry)
    End Interface

    ''' <summary>
    ''' A sequence writer that nests elements, for XML output.
    ''' </summary>
    Public Interface IXmlSequenceWriter
        Inherits ISequenceWriter
        Sub WriteStartElement(ByVal localName As String)
        Sub WriteAttributeString(ByVal localName As String, ByVal value As String)
        Sub WriteEndElement()
        Sub Flush()
    End Interface

    ''' <summary>
    ''' Writes a snapshot to a stream as the UTF-16 text of a .reg file.
    ''' </summary>
    Public Class StreamSequenceWriter
        Implements ISequenceWriter

        Private m_writer As StreamWriter
        Private m_autoFlush As Boolean

        Public Sub New(ByVal stream As Stream)
            m_writer = New StreamWriter(stream, Encoding.Unicode)
        End Sub

        ''' <summary>
        ''' When True each write is flushed through to the underlying stream.
        ''' </summary>
        Public Property AutoFlush() As Boolean
            Get
                Return m_autoFlush
            End Get
            Set(ByVal value As Boolean)
                m_autoFlush = value
            End Set
        End Property

        Public Sub WritePreamble()
            Write("Windows Registry Editor Version 5.00" & System.Environment.NewLine)
        End Sub

        Public Sub Write(ByVal text As String) Implements ISequenceWriter.Write
            m_writer.Write(text)
            If m_autoFlush Then m_writer.Flush()
        End Sub

        ''' <summary>
        ''' Writes the value in the .reg notation of its type: a quoted string, dword:, hex: for
        ''' binary data and hex(type): for every other type.
        ''' </summary>
        Public Sub Write(ByVal name As String, ByVal value As ValueEntry) Implements ISequenceWriter.Write
            Dim text As New StringBuilder
            RegistryExporter.ToText(name, value, text)
            Write(text.ToString())
        End Sub

        Public Sub Close()
            m_writer.Close()
        End Sub

    End Class

End Namespace
