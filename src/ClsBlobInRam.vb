Imports System.Text
''' <summary>
''' Keeps a table of certificate blobs keyed by certificate ID in memory. The table and its count
''' are Shared, so constructing any new instance empties the table for every caller.
''' </summary>
Public Class ClsBlobInRam
    ''' <summary>
    ''' Slots 0 to plNumberBlobElements - 1 are in use. A slot freed by Remove keeps its place with
    ''' sCertID set to "" until Insert reuses it.
    ''' </summary>
    Private Shared ptBlobElements() As BlobElement
    Private Shared plNumberBlobElements As Integer
    Public Sub New()
        ' The array keeps one empty slot while the count is 0. The first append in Insert then
        ' resizes to 0 To 0 and fills that slot.
        plNumberBlobElements = 0
        ReDim ptBlobElements(0)
    End Sub
    ''' <summary>
    ''' Parses a packet laid out as a 4-byte ID length N, N bytes of UTF-16 ID, a 4-byte blob length
    ''' M, then M blob bytes. Lengths are read in BitConverter's machine byte order. For example, ID
    ''' "AB" with a 3-byte blob needs 4+4+4+3 = 15 bytes. Returns 0 when an existing ID was
    ''' overwritten, 2 when a freed slot was reused, 1 when the table grew, and -1 on any exception.
    ''' </summary>
    Public Function Insert(ByVal bIn() As Byte) As Integer
        Try
            Dim lLength As Integer
            Dim bCertID() As Byte
            Dim bBlob() As Byte
            Dim lLengthBlob As Integer
            Dim i As Integer
            Dim sCertID As String
            Dim iPosition As Integer
            Dim iInsert As Integer
            Dim lDeleteRecord As Integer
            Dim tBlobElement As BlobElement
            Dim lOkToInsert As Integer
            iPosition = 0
            ' With fewer than 4 bytes, N becomes 0. That gives the empty array 0 To -1 and an
            ' empty ID.
            If bIn.Length > 3 Then
                lLength = BitConverter.ToInt32(bIn, iPosition)
            Else
                lLength = 0
            End If
            iPosition = iPosition + 4
            ReDim bCertID(0 To lLength - 1)
            ' A declared length longer than the remaining bytes makes Array.Copy throw. The Catch
            ' below turns that into -1.
            Array.Copy(bIn, iPosition, bCertID, 0, lLength)
            sCertID = System.Text.Encoding.Unicode.GetString(bCertID)
            iPosition = iPosition + lLength
            ' The blob length is read only when at least 4 bytes remain after the ID. Otherwise
            ' the blob is empty.
            If bIn.Length > iPosition + 3 Then
                lLengthBlob = BitConverter.ToInt32(bIn, iPosition)
            Else
                lLengthBlob = 0
            End If
            iPosition = iPosition + 4
            ReDim bBlob(0 To lLengthBlob - 1)
            Array.Copy(bIn, iPosition, bBlob, 0, lLengthBlob)
            iPosition = iPosition + lLengthBlob
            tBlobElement = New BlobElement()
            tBlobElement.sCertID = sCertID
            tBlobElement.bBlob = bBlob
            iInsert = -1
            lDeleteRecord = -1
            lOkToInsert = -1
            If plNumberBlobElements > 0 Then
                ' An exact ID match ends the scan at once. Until then, each freed slot seen
                ' overwrites lDeleteRecord, so the last freed slot before a match (or before the
                ' end) is the one that would be reused.
                For i = 0 To plNumberBlobElements - 1
                    If ptBlobElements(i).sCertID = tBlobElement.sCertID Then
                        iInsert = i
                        Exit For
                    End If
                    If ptBlobElements(i).sCertID = "" Then
                        lDeleteRecord = i
                    End If
                Next
            End If
            If iInsert > -1 Then
                ptBlobElements(iInsert) = tBlobElement
                lOkToInsert = 0
            ElseIf lDeleteRecord > -1 Then
                ptBlobElements(lDeleteRecord) = tBlobElement
                lOkToInsert = 2
            Else
                ' The table grows by one and the new element goes at the old count. The count is
                ' incremented only after the store.
                ReDim Preserve ptBlobElements(0 To plNumberBlobElements)
                ptBlobElements(plNumberBlobElements) = tBlobElement
                plNumberBlobElements = plNumberBlobElements + 1
                lOkToInsert = 1
            End If
            Insert = lOkToInsert
        Catch ex As Exception
            Insert = -1
            ModEventLogs.LogEvents("The server function 'Insert' throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
        Return Insert
    End Function
    ''' <summary>
    ''' Reads the same 4-byte length and UTF-16 ID prefix as Insert. It then frees the first
    ''' matching slot by blanking its ID and shrinking its blob to a single byte. The slot stays
    ''' counted, so later Inserts can reuse it. Returns 1 if found, 0 if not. There is no Try, so
    ''' malformed input throws to the caller.
    ''' </summary>
    Public Function Remove(ByVal bIn() As Byte) As Integer
        Dim lLength As Integer
        Dim bCertID() As Byte
        Dim sCertID As String
        Dim i As Integer
        If bIn.Length > 3 Then
            lLength = BitConverter.ToInt32(bIn, 0)
        Else
            lLength = 0
        End If
        ReDim bCertID(0 To lLength - 1)
        Array.Copy(bIn, 4, bCertID, 0, lLength)
        sCertID = System.Text.Encoding.Unicode.GetString(bCertID)
        Remove = 0
        If plNumberBlobElements > 0 Then
            For i = 0 To plNumberBlobElements - 1
                If ptBlobElements(i).sCertID = sCertID Then
                    ptBlobElements(i).sCertID = ""
                    ReDim ptBlobElements(i).bBlob(0)
                    Remove = 1
                    Exit For
                End If
            Next
        End If
        Return Remove
    End Function
    ''' <summary>
    ''' Looks up a blob by ID and builds the reply in bOut as a 4-byte status, a 4-byte blob length,
    ''' then the blob bytes. The status is 1 when found, 0 when not found and -1 on exception. A
    ''' found 3-byte blob gives an 11-byte reply, and a miss gives 8 bytes with length 0.
    ''' </summary>
    Public Function GetElement(ByVal bIn() As Byte, ByRef bOut() As Byte) As Integer
        Dim lLength As Integer
        Dim bCertID() As Byte
        Dim sCertID As String
        Dim i As Integer
        Dim lOK As Integer
        Dim bOK() As Byte
        Dim bLen() As Byte
        Dim tBlobElement As BlobElement
        Dim bBlob() As Byte
        ' Both buffers start empty, so a miss or an exception still yields a well-formed reply
        ' with a zero length and no blob.
        ReDim bBlob(-1)
        ReDim bOut(-1)
        Try

            If bIn.Length > 3 Then
                lLength = BitConverter.ToInt32(bIn, 0)
            Else
                lLength = 0
            End If
            ReDim bCertID(0 To lLength - 1)
            Array.Copy(bIn, 4, bCertID, 0, lLength)
            sCertID = System.Text.Encoding.Unicode.GetString(bCertID)
            lOK = 0
            tBlobElement = New BlobElement()
            tBlobElement.sCertID = ""
            tBlobElement.sSerial = ""
            If plNumberBlobElements > 0 Then
                For i = 0 To plNumberBlobElements - 1
                    If ptBlobElements(i).sCertID = sCertID Then
                        tBlobElement = ptBlobElements(i)
                        lOK = 1
                        bBlob = tBlobElement.bBlob
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            lOK = -1
            ModEventLogs.LogEvents("The server function 'GetElement' throws the error: " & ex.Message, EVENTLOG_ERROR_TYPE, ModGlobals.gsSERVICE_NAME, EventLogEntryType.Error, ModGlobals.gsAPPLICATION)
        End Try
        ' The reply is built after the Try, so it is sent even when parsing failed.
        bOK = System.BitConverter.GetBytes(lOK)
        AppendArrayByte(bOut, bOK)
        bLen = System.BitConverter.GetBytes(bBlob.Length)
        AppendArrayByte(bOut, bLen)
        AppendArrayByte(bOut, bBlob)
        Return lOK
    End Function

End Class
