Imports System.Runtime.InteropServices

''' <summary>Reads the tile images of one table of a tile database (SQLite) through libsqlite3.</summary>
Public Module TileDatabase

    ''' <summary>
    ''' Flags 1 opens the database read-only. Each native call returns 0 (SQLITE_OK) on success,
    ''' which Tiles asserts for the open and the prepare.
    ''' </summary>
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_open_v2(filename As String, ByRef db As IntPtr, flags As Integer, vfs As IntPtr) As Integer
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_prepare_v2(db As IntPtr, sql As String, nByte As Integer, ByRef stmt As IntPtr, tail As IntPtr) As Integer
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_step(stmt As IntPtr) As Integer
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_column_blob(stmt As IntPtr, col As Integer) As IntPtr
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_column_bytes(stmt As IntPtr, col As Integer) As Integer
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_column_int(stmt As IntPtr, col As Integer) As Integer
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_finalize(stmt As IntPtr) As Integer
    End Function
    <DllImport("libsqlite3.so.0")> Private Function sqlite3_close(db As IntPtr) As Integer
    End Function

    ''' <summary>(zoom level, tile image) of every tile in the table.</summary>
    Public Function Tiles(filename As String, table As String) As List(Of (Zoom As Integer, Image As Bitmap))
        Dim db As IntPtr, stmt As IntPtr
        Assert.Equal(0, sqlite3_open_v2(filename, db, 1, IntPtr.Zero))
        Dim result As New List(Of (Zoom As Integer, Image As Bitmap))
        Try
            Assert.Equal(0, sqlite3_prepare_v2(db, "SELECT zoom_level, tile_data FROM " & table, -1, stmt, IntPtr.Zero))
            ' sqlite3_step returns 100 (SQLITE_ROW) while a row is ready; any other code, whether
            ' done or an error, ends the loop.
            Do While sqlite3_step(stmt) = 100
                ' Column indexes follow the SELECT: 0 is zoom_level and 1 is tile_data. The byte
                ' count sizes the array, so a 5-byte blob gives bounds 0 to 4.
                Dim png(sqlite3_column_bytes(stmt, 1) - 1) As Byte
                Marshal.Copy(sqlite3_column_blob(stmt, 1), png, 0, png.Length)
                ' The MemoryStream stays open because a Bitmap made from a stream needs it for its
                ' whole life.
                result.Add((sqlite3_column_int(stmt, 0), New Bitmap(New MemoryStream(png))))
            Loop
            sqlite3_finalize(stmt)
        Finally
            ' This runs even when an assertion or an image load throws.
            sqlite3_close(db)
        End Try
        Return result
    End Function
End Module
