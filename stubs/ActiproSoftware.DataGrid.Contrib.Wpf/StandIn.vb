' Stand-in for the outside assembly ActiproSoftware.DataGrid.Contrib.Wpf, which can't be had here: it holds
' only the types and members that Dorveren calls (see the README, "stubs/").
