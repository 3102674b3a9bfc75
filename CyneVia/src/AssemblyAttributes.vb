' The VB tests (tests/CyneVia.Tests) reach the program's Friend types: licence session, shortcut profile, ini file,
' block library and the main window's controls.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CyneVia.Tests")>
