Module Program
  Sub Main()
    Console.WriteLine("x")
  End Sub
End Module
