' The web resources that ePivotTableControl.CreateChildControls names.
<Assembly: System.Web.UI.WebResource("PivotTable.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("FilterTree.js", "text/javascript")>
<Assembly: System.Web.UI.WebResource("filter.gif", "image/gif")>
<Assembly: System.Web.UI.WebResource("drillup.gif", "image/gif")>
<Assembly: System.Web.UI.WebResource("expand.gif", "image/gif")>
<Assembly: System.Web.UI.WebResource("shrink.gif", "image/gif")>
<Assembly: System.Web.UI.WebResource("close.gif", "image/gif")>
