' Stand-in for the outside assembly Microsoft.Office.Interop.Excel, which can't be had here: it holds
' only the types and members that Dorveren calls (see the README, "stubs/").
