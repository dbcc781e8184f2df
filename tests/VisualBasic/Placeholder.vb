' The Visual Basic parts' tests come in with their issues.
