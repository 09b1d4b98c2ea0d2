<%@ WebHandler Language="C#" Class="DrataVia.ServerControls.ThumbHandler" %>
