' Stand-in for the receipt printer driver's DEVMODE API (a vendor library that can't be had here).
' It holds one receipt printer's settings and paper bins in memory, with only the members Form1
' calls. Every call returns 0 on success.
Imports System.Runtime.InteropServices

Namespace Global.com.epson.pos.driver

    Public Class APDDM

        ' Items: the paper source, the names of the paper bins and the print mode.
        Private Const ITEM_PAPER_SOURCE As Integer = 15
        Private Const ITEM_PAPER_BIN_NAMES As Integer = 4111
        Private Const ITEM_PRINTING_BPP As Integer = &H13

        ' Bytes each bin name takes in the name buffer.
        Private Const BIN_NAME_SIZE As Integer = 64

        Private ReadOnly m_BinNames() As String = {"Roll Paper", "Document[NoFeed,NoCut]", "Document[Feed,Cut]", "Document[Feed,NoCut]", "Document[NoFeed,Cut]"}
        Private ReadOnly m_BinValues() As Short = {15, 257, 258, 259, 260}

        ' The settings as item and 4-byte value, in the order they were first set.
        Private ReadOnly m_Settings As New Dictionary(Of Integer, Integer) From {
            {ITEM_PAPER_SOURCE, m_BinValues(0)}, {ITEM_PRINTING_BPP, 0}}

        ' Buffers handed out by GetRange, freed by Close.
        Private ReadOnly m_Buffers As New List(Of IntPtr)
        Private m_Open As Boolean

        Public Function OpenW(ByVal printerName As String, ByVal mode As Integer, ByVal hdevmode As IntPtr) As Integer
            If m_Open Then Return 1
            m_Open = True
            Return 0
        End Function

        Public Function GetRange(ByVal item As Integer, ByRef data As IntPtr, ByRef headerSize As UInteger, ByRef dataSize As UInteger) As Integer
            If Not m_Open Then Return 1
            Select Case item
                Case ITEM_PAPER_SOURCE
                    data = Marshal.AllocHGlobal(m_BinValues.Length * 2)
                    Marshal.Copy(m_BinValues, 0, data, m_BinValues.Length)
                    headerSize = m_BinValues.Length * 2
                Case ITEM_PAPER_BIN_NAMES
                    Dim names(m_BinNames.Length * BIN_NAME_SIZE - 1) As Byte
                    For i As Integer = 0 To m_BinNames.Length - 1
                        System.Text.Encoding.Unicode.GetBytes(m_BinNames(i), 0, m_BinNames(i).Length, names, i * BIN_NAME_SIZE)
                    Next
                    data = Marshal.AllocHGlobal(names.Length)
                    Marshal.Copy(names, 0, data, names.Length)
                    headerSize = names.Length
                Case Else
                    Return 1
            End Select
            m_Buffers.Add(data)
            dataSize = m_BinNames.Length
            Return 0
        End Function

        Public Function SetData(ByVal item As Integer, ByVal address As Integer, ByVal size As Integer) As Integer
            If Not m_Open Then Return 1
            m_Settings(item) = Marshal.ReadInt32(New IntPtr(address))
            Return 0
        End Function

        ' With a zero pointer this reports the size it needs and fails; with a buffer it copies the
        ' settings out as item and value pairs of 4 bytes each.
        Public Function GetDevmodeW(ByRef devmode As IntPtr, ByRef size As UInteger) As Integer
            If Not m_Open Then Return 1
            Dim needed As Integer = m_Settings.Count * 8
            If devmode = IntPtr.Zero OrElse size < needed Then
                size = needed
                Return 1
            End If
            Dim offset As Integer = 0
            For Each setting In m_Settings
                Marshal.WriteInt32(devmode, offset, setting.Key)
                Marshal.WriteInt32(devmode, offset + 4, setting.Value)
                offset += 8
            Next
            size = needed
            Return 0
        End Function

        Public Function Close() As Integer
            If Not m_Open Then Return 1
            For Each buffer In m_Buffers
                Marshal.FreeHGlobal(buffer)
            Next
            m_Buffers.Clear()
            m_Open = False
            Return 0
        End Function

    End Class

End Namespace
