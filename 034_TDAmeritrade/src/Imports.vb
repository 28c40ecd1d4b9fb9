Imports Microsoft.VisualBasic.FileIO
