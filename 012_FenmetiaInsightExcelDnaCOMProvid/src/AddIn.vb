Imports System.Runtime.InteropServices.Marshal
