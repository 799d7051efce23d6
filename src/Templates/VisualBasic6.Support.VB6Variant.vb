
' Variant values of this project are rendered as VB6Variant (pragma changetype Variant, VB6Variant).
' Each converted class that supports it carries its own conversions to and from VB6Variant.
