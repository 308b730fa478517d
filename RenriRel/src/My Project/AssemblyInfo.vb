' The tests drive the program through its default form instances (My.Forms).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("RenriRel.Tests")>
