Imports System.Runtime.InteropServices

''' <summary>
''' Reads and writes the game's memory, which is this process's, at address + offset, and finds an
''' item of a game pool by its handle.
''' </summary>
Public Module Functions
    Public Function GetByte(offset As Int32, address As Int32) As Byte
        Return Marshal.ReadByte(New IntPtr(address + offset))
    End Function
    Public Function GetInt(offset As Int32, address As Int32) As Int32
        Return Marshal.ReadInt32(New IntPtr(address + offset))
    End Function
    Public Function GetFloat(offset As Int32, address As Int32) As Single
        Return BitConverter.ToSingle(BitConverter.GetBytes(GetInt(offset, address)), 0)
    End Function

    Public Sub SetByte(offset As Int32, address As Int32, value As Byte)
        Marshal.WriteByte(New IntPtr(address + offset), value)
    End Sub
    Public Sub SetInt(offset As Int32, address As Int32, value As Int32)
        Marshal.WriteInt32(New IntPtr(address + offset), value)
    End Sub
    Public Sub SetFloat(offset As Int32, address As Int32, value As Single)
        SetInt(offset, address, BitConverter.ToInt32(BitConverter.GetBytes(value), 0))
    End Sub

    ''' <summary>
    ''' The Int32 at poolAddress points to the pool, whose first four Int32 are the base address of
    ''' its objects, the base address of its flag bytes, its count and its entry size. A handle is
    ''' the item's index times 256 plus its slot's flag byte; any other handle gives 0.
    ''' </summary>
    Public Function GetAddressOfItemInPool(poolAddress As Int32, handle As Int32) As Int32
        Dim pool As Int32 = GetInt(0, poolAddress)
        Dim index As Int32 = handle >> 8
        If handle < 0 OrElse index >= GetInt(8, pool) OrElse GetByte(index, GetInt(4, pool)) <> (handle And &HFF) Then Return 0
        Return GetInt(0, pool) + index * GetInt(12, pool)
    End Function

    ''' <summary>
    ''' Writes into the vehicle that the handle names, found in the game's vehicle pool.
    ''' </summary>
    Public Sub SetVehicleFloat(offset As Int32, handle As Int32, value As Single)
        SetFloat(offset, GetAddressOfItemInPool(&H15C17B0, handle), value)
    End Sub
End Module
