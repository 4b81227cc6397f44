// Popup form of the admin ad pages: #promptWindow (the form) over #messWindow, hidden until ShowWindow()
function ShowWindow() { $('#messWindow,#promptWindow').show(); }
function HideWindow() { $('#messWindow,#promptWindow').hide(); }
$(function () { HideWindow(); });
