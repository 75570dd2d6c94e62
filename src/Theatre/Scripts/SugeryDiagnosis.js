// Keeps the footer's hidden ICD code equal to the code typed in the footer, which the page reads
// to tell a new diagnosis from one already listed or being edited.
$(document).on('input change', 'input[id$="_txticdcode"]', function () {
    $(this).closest('tr').find('input[id$="_hidDiagCode"]').val(this.value);
});
