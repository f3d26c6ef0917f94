' Reads the first network adapter record through the IP Helper API and turns its address bytes
' into text. The constructor calls GetMacAddress once and caches the result, so MacAddressText
' never queries again. GetMacAddress sizes, allocates, fills and frees its own native buffer.
Imports System.Runtime.InteropServices
Imports System.ComponentModel


Class MacAddress
    Private Const ERROR_BUFFER_OVERFLOW As Integer = &H6F
    Private Const LMEM_FIXED As Integer = &H0
    Private Const LMEM_ZEROINIT As Integer = &H40
    Private mMacADDR As String

    Public ReadOnly Property MacAddressText()
        Get
            Return mMacADDR
        End Get
    End Property
    Public Sub New()
        Dim arrMacADDR As Byte()
        arrMacADDR = GetMacAddress()
        ' Six bytes become 17 characters: two hex digits each, joined by five hyphens.
        mMacADDR = BitConverter.ToString(arrMacADDR)
    End Sub

    Public Function GetMacAddress() As Byte()
        Dim pAdapterInfo As IntPtr = IntPtr.Zero
        Try
            Dim lAdapterInfoSize As Integer = 0
            Dim lOIDPtr As IntPtr
            Dim lOIDLength() As Integer
            Dim lOIDValue() As Byte

            ' The first call passes a zero pointer and size 0, so the API writes the needed size
            ' into the ByRef argument.
            If (GetAdaptersInfo(pAdapterInfo, lAdapterInfoSize) = ERROR_BUFFER_OVERFLOW) Then

                pAdapterInfo = LocalAlloc(LMEM_ZEROINIT, lAdapterInfoSize)

                GetAdaptersInfo(pAdapterInfo, lAdapterInfoSize)

            End If

            ' A 4-byte count is read at offset 400 of the first record; the ToInt32 arithmetic
            ' assumes 32-bit addresses.
            lOIDPtr = New IntPtr(pAdapterInfo.ToInt32 + 400)

            ReDim lOIDLength(0)
            Marshal.Copy(lOIDPtr, lOIDLength, 0, 1)

            ' A count of 1 to 7 copies that many bytes from offset 404; any other count returns
            ' seven zero bytes.
            If (lOIDLength(0) >= 1) And (lOIDLength(0) <= 7) Then

                ReDim lOIDValue(lOIDLength(0) - 1)
                lOIDPtr = New IntPtr(pAdapterInfo.ToInt32 + 404)
                Marshal.Copy(lOIDPtr, lOIDValue, 0, lOIDLength(0))
            Else
                'Return Empty byte array
                Return New Byte(6) {}
            End If

            Return lOIDValue
        Catch
            Return New Byte(6) {}
        Finally
            If (Not pAdapterInfo.Equals(IntPtr.Zero)) Then
                ' LocalFree returns zero on success, so any other result raises the last Win32
                ' error.
                If (Not (IntPtr.Zero.Equals(LocalFree(pAdapterInfo)))) Then
                    Throw New Win32Exception(Marshal.GetLastWin32Error())
                End If

                pAdapterInfo = IntPtr.Zero
            End If
        End Try
    End Function

    Private Declare Function GetAdaptersInfo Lib "Iphlpapi" (ByVal pAdapterInfo As IntPtr, ByRef pOutBufLen As Integer) As Integer
    Private Declare Function LocalAlloc Lib "coredll" (ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    Private Declare Function LocalFree Lib "coredll" (ByVal hMem As IntPtr) As IntPtr
End Class
