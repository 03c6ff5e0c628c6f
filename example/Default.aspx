<%@ Page %>
<%@ Register TagPrefix="ncs" Namespace="NetChartsServer" Assembly="NetChartsServer" %>
<!DOCTYPE html>
<html>
<head><title>NetChartsServer example</title></head>
<body>
<h1>Quarterly sales</h1>
<ncs:NSWebChart ID="SalesChart" runat="server" Project="examples" ChartFile="bar" Width="400" Height="300" ToolTip="Sales by quarter" />
<h2>By region</h2>
<ncs:NSWebTable ID="SalesTable" runat="server" Project="examples" TableFile="sales" Width="200" BorderStyle="Solid" BorderWidth="1" BorderColor="#336699" BackColor="#EEF4FA" Font-Names="Verdana" />
</body>
</html>
