' Frm_更新服務員 宣告 AllSpecialDirectory(7) 為此型別的陣列，目前未讀取任何成員。
Public Class EverySpecialDirectory
End Class
