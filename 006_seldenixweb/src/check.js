/* The helpers that the forms' check scripts call (EditPage.WEBuildCheckScript, TaskPage.WriteCheckWarpJScript). */
function isWhitespace(s) { return (s == null) || (/^\s*$/).test(s); }
function isInteger(s) { return /^-?\d+$/.test(s); }
function isFloat(s) { return /^-?\d*\.?\d+$/.test(s); }
function CheckNumber(s) { return /^\d*\.?\d+$/.test(s); }
/* A character outside 0 to 255 counts as two, as in the code's own strlength. */
function strlength(s) { return s.replace(/[^\x00-\xff]/g, 'xx').length; }
function isDateFormat(s) { return !isNaN(Date.parse(s.replace(/-/g, '/'))); }
function isDateFormat1(s) { return isDateFormat(s); }
/* False when date a is later than date b; an empty date passes. */
function datecompile(a, b, sep) { if (!a || !b) return true; return new Date(a.replace(/-/g, '/')) <= new Date(b.replace(/-/g, '/')); }
/* The text of an editable DIV field, which its onblur copies into the form field. */
function getMDataValue(f, n) { return document.getElementById(n + 'DIV').innerHTML; }
