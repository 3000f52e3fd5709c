<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="TestPicker.aspx.vb" Inherits="iProject.TestPicker" %>
<!DOCTYPE html>
<html>
<head>
  <title>Test the project pickers</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <h3>Project pickers</h3>
    <p>Autocomplete picker: <ipj:iProjectPickerACTB ID="test" runat="server" Type="PickAllActive" /></p>
    <p>
      Picker text box (type a title and press Enter, or click the search image):
      <asp:TextBox ID="txtxt" runat="server" />
      <ipj:iProjectPickerTextBox ID="IProjectPickerTextBox1" runat="server" DataTextBoxID="txtxt" FieldName="Title" ShowTextbox="True" />
    </p>
  </form>
</body>
</html>
