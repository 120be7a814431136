''' <summary>
''' Reads sizes from a text file, one per line, and packs them largest first onto disks of equal
''' capacity. It prints each closed disk's leftover space, then the totals and the run time.
''' Pressing "r" runs Main again recursively with fresh counters.
''' </summary>
Module Backup
    Private Const DISK_SIZE As Long = 716800

    Sub Main()
        Dim start As Date = Date.Now
        Dim blist As String = My.Computer.FileSystem.ReadAllText("C:\blist.txt")
        ' Sorting descending makes the inner scan take the largest size that still fits the
        ' current disk.
        Dim sizes As List(Of Integer) = blist.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList.ConvertAll(AddressOf Convert.ToInt32).OrderByDescending(Function(ByVal size As Integer) size).ToList

        Dim disk As Long = DISK_SIZE
        Dim diskAnz As Long = 0
        Dim sumSize As Long = 0
        Dim sumFree As Long = 0
        Dim i As Long
        ' A size larger than a disk fits on none and stays out of the plan.
        sizes.RemoveAll(Function(ByVal size As Integer) size > DISK_SIZE)
        Console.WriteLine("Anzhal der Dateien: " & sizes.Count)
        While sizes.Count > 0
            i = 0
            'neuer Loop
            While i < sizes.Count AndAlso disk - sizes(i) < 0
                i += 1
            End While
            ' When i reaches sizes.Count, nothing fits, so the disk closes; e.g. 100 left with
            ' sizes 300 and 200 gives i = 2.
            If sizes.Count - i > 0 Then
                disk -= sizes(i)
                sumSize += sizes(i)
                sizes.RemoveAt(i)
            Else
                diskAnz += 1
                Console.WriteLine("Datenträger " & diskAnz & ": " & disk)
                sumFree += disk
                disk = DISK_SIZE
            End If
        End While
        ' Counts the last disk, which the loop leaves open, and its free space.
        diskAnz += 1
        sumFree += disk
        Console.WriteLine("Anzahl an Datenträgern " & diskAnz)
        Console.WriteLine("Datenmenge: " & sumSize & "kB")
        ' With two disks and 716800 free, 100 / 1433600 * 716800 gives 50%.
        Console.WriteLine("Nichtgenutzer Speicherplatz: " & sumFree & "kB (" & (100 / (diskAnz * DISK_SIZE)) * sumFree & "%)")
        Console.WriteLine("Dauer: " & (Date.Now - start).TotalMilliseconds & "ms")
        If Console.ReadKey.KeyChar = "r" Then
            Console.WriteLine()
            Main()
        End If
    End Sub

End Module
