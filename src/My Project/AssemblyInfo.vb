' The tests reach the program's Friend parts, such as the stats module and its instances in globals.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ADP600.Tests")>
