/*
 * PopCalendarFunctionsAjaxNet.js: the functions that PopCalendar's markup and scripts call on a
 * page: the icon, the text box's events, the date ranges, and client validation with the same
 * rules, order and default messages as the server's ValidateCalendar. Needs PopCalendarAjaxNet.js.
 */
var PopCalendarFunctions = {
    majorVersion: 1,
    minorVersion: 0
};

/* Bounds of the box: 'Hoy' (today), 'yyyy-MM-dd' or 'C:' + another box's id, plus days. */
function __PopCalAddCalendarRange(textBoxId, from, fromIncrement, fromMessage, to, toIncrement, toMessage) {
    var box = document.getElementById(textBoxId);
    if (box) {
        // The box's Required attribute is PopCalendar's rule: the browser's own check of it stays off.
        if (box.form && box.getAttribute('Required')) box.form.noValidate = true;
        box.PopCalRange = {
            from: from, fromIncrement: fromIncrement, fromMessage: fromMessage,
            to: to, toIncrement: toIncrement, toMessage: toMessage
        };
    }
}

function __PopCalShowCalendar(textBoxId, iconSpan) {
    var box = document.getElementById(textBoxId), cal = PopCalendar.calendarOf(box);
    if (cal) cal.show(box, iconSpan);
}

function __PopCalSetFocus(box, event) {
    box.PopCalOldValue = box.value;
}

function __PopCalSetBlur(box, event) {
    __PopCalFormatControl(box);
}

/* Reads the typed text by the box's Format and writes it back in that Format. */
function __PopCalFormatControl(box) {
    var cal = PopCalendar.calendarOf(box), format = box.getAttribute('Format');
    if (!cal || box.value.replace(/\s+/g, '') == '') {
        __PopCalHideMessage(box);
        return true;
    }
    var date = PopCalendar.parseDate(cal, box.value, format);
    if (!date) {
        __PopCalShowMessage(box, box.getAttribute('InvalidDateMessage') || 'Invalid Date');
        return false;
    }
    box.value = PopCalendar.formatDate(cal, date, format);
    __PopCalHideMessage(box);
    return true;
}

/* Runs the box's PostBack with its text (inside an UpdatePanel). */
function __PopCalSelectDate(textBoxId) {
    var box = document.getElementById(textBoxId);
    if (box) PopCalendar.postBack(box, box.value);
}

/* The message of the box's date, '' when it is valid. */
function __PopCalDateMessage(box) {
    var cal = PopCalendar.calendarOf(box), text = box.value;
    if (!cal) return '';
    var date = PopCalendar.parseDate(cal, text, box.getAttribute('Format'));
    if (!date && text.replace(/\s+/g, '') != '') return box.getAttribute('InvalidDateMessage') || 'Invalid Date';
    if (!date) return box.getAttribute('Required') == 'true' ? (box.getAttribute('RequiredDateMessage') || 'Date is Required') : '';
    var refusal = cal.refusal(date, box), range = box.PopCalRange || {};
    if (refusal == 'holiday') return box.getAttribute('HolidayMessage') || 'Disabled Holidays';
    if (refusal == 'weekend') return box.getAttribute('WeekendMessage') || 'Disabled Weekends';
    if (refusal == 'from') return range.fromMessage || 'Out of Range';
    if (refusal == 'to') return range.toMessage || 'Out of Range';
    return '';
}

/* The validator's client function. */
function __PopCalValidateOnSubmit(source, args) {
    var box = document.getElementById(source.controltovalidate);
    var message = box ? __PopCalDateMessage(box) : '';
    source.errormessage = message;
    args.IsValid = message == '';
}

/* The evaluation function that ASP.NET's client validation calls with the message span. */
function __PopCalCustomValidatorEvaluateIsValid(validator) {
    var box = document.getElementById(validator.controltovalidate);
    var cal = PopCalendar.calendarOf(box);
    if (!box || (cal && cal.clientValidator == 0)) return true;
    var args = { Value: box.value, IsValid: true };
    var validate = window[validator.clientvalidationfunction || validator.getAttribute('clientvalidationfunction')];
    if (validate) validate(validator, args);
    if (args.IsValid) __PopCalHideMessage(box);
    else __PopCalShowMessage(box, validator.errormessage);
    return args.IsValid;
}

/* After a postback with a server error: shows the box's message once the box is in the page. */
function __PopCalShowMessageWaitForControl(textBoxId) {
    var box = document.getElementById(textBoxId);
    if (box && document.getElementById(box.getAttribute('Calendar') + '_MessageError')) __PopCalShowMessage(box, null);
    else setTimeout(function () { __PopCalShowMessageWaitForControl(textBoxId); }, 100);
}

/*
 * Shows the message span of the box's calendar (calendar id + '_MessageError'): TextMessage
 * where the box has one, else the message (null keeps the server's text). It sits under the
 * text box, right of the icon (MessageAlignment 'RightCalendarControl') or where the message
 * container wrote it ('MessageContainer').
 */
function __PopCalShowMessage(box, message) {
    var span = document.getElementById(box.getAttribute('Calendar') + '_MessageError');
    if (!span) return;
    if (message != null) span.innerHTML = box.getAttribute('TextMessage') || message;
    if (span.getAttribute('ShowMessageBox') == 'true') alert(message != null ? message : span.getAttribute('errormessage'));
    if (span.getAttribute('ShowErrorMessage') == 'false') return;
    span.style.visibility = 'visible';
    span.style.display = 'inline';
    var alignment = span.getAttribute('MessageAlignment');
    if (alignment == 'MessageContainer') {
        if (span.getAttribute('rtlLeft')) {
            span.style.left = (parseInt(span.getAttribute('rtlLeft'), 10) + parseInt(span.getAttribute('rtlWidth'), 10) - span.offsetWidth) + 'px';
        }
        return;
    }
    var anchor = alignment == 'RightCalendarControl' ? document.getElementById(box.getAttribute('Calendar') + '_Control') : null;
    var rect = (anchor || box).getBoundingClientRect();
    PopCalendar.placeAt(span, (anchor ? rect.right + 2 : rect.left) + window.pageXOffset, (anchor ? rect.top : rect.bottom) + window.pageYOffset);
}

function __PopCalHideMessage(box) {
    var span = document.getElementById(box.getAttribute('Calendar') + '_MessageError');
    if (!span) return;
    span.style.visibility = 'hidden';
    if (span.getAttribute('MessageAlignment') != 'MessageContainer') span.style.display = 'none';
}
