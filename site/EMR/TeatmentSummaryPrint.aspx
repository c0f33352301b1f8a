<%@ Page Language="C#" AutoEventWireup="false" Inherits="EMR_TeatmentSummaryPrint" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Treatment Summary</title>
    <link href="../LabResult/css/CommonStyles.css" rel="stylesheet" type="text/css" />
    <script src="../Scripts/jquery.min.js" type="text/javascript"></script>
    <script type="text/javascript">
        function SetWidth() { $('#PrintAreaDiv').css('width', '100%'); }
    </script>
</head>
<body>
    <form id="frmPrintPreview" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="divTools">
            <span id="spTitle" runat="server"></span>
            <img id="imgPrint" runat="server" src="../img/print.png" alt="Print" onclick="window.print();" />
            <img id="imgbtnclose" runat="server" src="../img/close.png" alt="Close" onclick="window.close();" />
            <input type="button" id="hidPrintbutton" runat="server" style="display: none;" />
        </div>
        <div id="PrintAreaDiv" runat="server"></div>
        <asp:GridView ID="grdList" runat="server" />
        <div class="clsFooterDiv"></div>
    </form>
</body>
</html>
