// The print button of a report shown in the browser.
function printReport() {
  window.print();
}
