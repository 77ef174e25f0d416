// xdr:col / xdr:colOff / xdr:row / xdr:rowOff の値要素は CT_COMMON_has_int_only (CT_Shared.cs)
// CT_twoCellAnchor.CreateFrom が CT_value として扱うため、同じクラスの別名とする
global using CT_value = JalvoRia.Xlsx.CT_COMMON_has_int_only;
