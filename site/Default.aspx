<%@ Page %>
<%@ Register TagPrefix="wdk" Namespace="WDKGUI" Assembly="WDKGUI" %>
<html>
<body>
<p><wdk:button runat="server" Text="Welcome. " /></p>
<p>USD to NIS: <wdk:currency runat="server" /></p>
<p>EUR to GBP: <wdk:currency runat="server" Source="EUR" Target="GBP" /></p>
<p>Unknown code: <wdk:currency runat="server" Source="XYZ" /></p>
<p>No code: <wdk:currency runat="server" Target="" /></p>
</body>
</html>
