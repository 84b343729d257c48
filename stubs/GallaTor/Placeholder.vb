Namespace GallaTor
End Namespace
