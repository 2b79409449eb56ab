/*
 * PopCalendarAjaxNet.js: the pop-up calendar of TALDELIX.Web.WebControl.PopCalendar.
 * PopCalendar's startup script creates one calendar object per text box with
 * PopCalendar.newCalendar(name), keeps it in a global of that name, sets its fields, calls
 * initCalendar() and then adds holidays and special days. The text box names the object in its
 * Calendar attribute and its date format in its Format attribute.
 */
var PopCalendar = {
    majorVersion: 1,
    minorVersion: 0.1,

    newCalendar: function (name) {
        return new PopCalendarObject(name);
    },

    /* The calendar object that a text box names in its Calendar attribute. */
    calendarOf: function (box) {
        var name = box ? box.getAttribute('Calendar') : null;
        return name ? window[name] : null;
    },

    addDays: function (date, days) {
        return new Date(date.getFullYear(), date.getMonth(), date.getDate() + days);
    },

    makeDate: function (year, month, day) {
        var date = new Date(2000, month - 1, day);
        date.setFullYear(year);
        return (date.getFullYear() == year && date.getMonth() == month - 1 && date.getDate() == day) ? date : null;
    },

    /* 'yyyy-mm-dd' as the server writes it. */
    parseISO: function (text) {
        var parts = String(text).split('-');
        return parts.length == 3 ? PopCalendar.makeDate(parseInt(parts[0], 10), parseInt(parts[1], 10), parseInt(parts[2], 10)) : null;
    },

    separatorOf: function (format) {
        var match = /[^dmy]/.exec(format || '');
        return match ? match[0] : '-';
    },

    /*
     * Reads text written in a Format such as 'dd/mm/yyyy', 'd-mmm-yy' or 'mmmm.dd.yyyy', as the
     * server's GetDateValue does: a two-digit year in a 'yy' format below centuryLimit is 20xx,
     * else 19xx; short month names that end in a dot may show '..' with the '.' separator.
     * Returns a Date, or null when the text is no date.
     */
    parseDate: function (cal, text, format) {
        var separator = PopCalendar.separatorOf(format), dot = '', day = 0, month = 0, year = 0, i, j;
        text = String(text || '').replace(/^\s+|\s+$/g, '');
        if (text == '') return null;
        if (separator == '.' && text.indexOf('..') != -1) {
            dot = '.';
            text = text.replace(/\.\./g, '.');
        }
        var parts = text.split(separator), tokens = format.split(separator);
        if (tokens.length != 3 || parts.length < 3) return null;
        for (i = 0; i < 3; i++) {
            var part = parts[i].toLowerCase(), token = tokens[i];
            if (token.charAt(0) == 'y' || token.charAt(0) == 'd' || token.length <= 2) {
                if (!/^\d+$/.test(part)) return null;
                var number = parseInt(part, 10);
                if (token.charAt(0) == 'y') {
                    year = number;
                    if (token == 'yy' && year <= 99) year += (year < cal.centuryLimit ? 2000 : 1900);
                } else if (token.charAt(0) == 'd') {
                    day = number;
                } else {
                    month = number;
                }
            } else {
                var names = token == 'mmm' ? cal.monthNameShort : cal.monthName;
                for (j = 0; j < names.length; j++) {
                    if (names[j].toLowerCase() == part + (token == 'mmm' ? dot : '')) month = j + 1;
                }
            }
        }
        return (day && month && year) ? PopCalendar.makeDate(year, month, day) : null;
    },

    /* Writes a date in a Format, as the server's SetDateValue does. */
    formatDate: function (cal, date, format) {
        var year = String(date.getFullYear()), month = date.getMonth() + 1, day = date.getDate();
        while (year.length < 4) year = '0' + year;
        var values = {
            yyyy: year, yy: year.substring(2), mmmm: cal.monthName[month - 1], mmm: cal.monthNameShort[month - 1],
            mm: (month < 10 ? '0' : '') + month, m: String(month), dd: (day < 10 ? '0' : '') + day, d: String(day)
        };
        return format.replace(/yyyy|yy|mmmm|mmm|mm|m|dd|d/g, function (token) { return values[token]; });
    },

    /*
     * A text box's From or To bound ('from' or 'to') as __PopCalAddCalendarRange set it: today,
     * a fixed date or another text box's date, plus the increment in days. An empty linked box
     * gives that box's own bound, following the chain once through each box. Null: no bound.
     */
    bound: function (box, which, seen) {
        var range = box ? box.PopCalRange : null, date = null;
        seen = seen || {};
        if (!range || seen[box.id]) return null;
        seen[box.id] = true;
        var value = range[which];
        if (value == 'Hoy') {
            date = PopCalendar.calendarOf(box).today;
        } else if (value.indexOf('C:') == 0) {
            var other = document.getElementById(value.substring(2)), cal = PopCalendar.calendarOf(other);
            date = cal ? PopCalendar.parseDate(cal, other.value, other.getAttribute('Format')) : null;
            if (!date) return PopCalendar.bound(other, which, seen);
        } else {
            date = PopCalendar.parseISO(value);
        }
        return date ? PopCalendar.addDays(date, range[which + 'Increment']) : null;
    },

    /* Runs the box's PostBack attribute with '9999x99x99' replaced by the text. */
    postBack: function (box, text) {
        var script = box.getAttribute('PostBack');
        if (script) new Function(script.replace('9999x99x99', text.replace(/\\/g, '\\\\').replace(/'/g, "\\'")))();
    },

    escape: function (text) {
        return String(text).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/"/g, '&quot;');
    },

    /* Moves an absolutely placed element to page coordinates x, y, whatever its offset parent. */
    placeAt: function (element, x, y) {
        element.style.left = '0px';
        element.style.top = '0px';
        var origin = element.getBoundingClientRect();
        element.style.left = Math.round(x - origin.left - window.pageXOffset) + 'px';
        element.style.top = Math.round(y - origin.top - window.pageYOffset) + 'px';
    }
};

function PopCalendarObject(name) {
    this.name = name;
    this.imgDir = '';
    this.CssClass = 'ClassicStyle';
    this.startAt = 0;
    this.weekend = '60';
    this.showWeekend = 0;
    this.selectWeekend = 1;
    this.showHolidays = 1;
    this.selectHoliday = 1;
    this.showSpecialDay = 1;
    this.buttons = 0;
    this.showToday = 1;
    this.todayString = '';
    this.selectDateMessage = '';
    this.showWeekNumber = 0;
    this.weekNumberFormula = 0;
    this.showDaysOutMonth = 0;
    this.BlankFieldText = '';
    this.addCarnival = 0;
    this.addGoodFriday = 0;
    this.CarnivalString = 'Carnival';
    this.GoodFridayString = 'Good Friday';
    this.ClientScriptDisabledDateStyle = '';
    this.ClientScriptHolidayDateStyle = '';
    this.ClientScriptSpecialDateStyle = '';
    this.ClientScriptWeekendDateStyle = '';
    this.ClientScriptOnDateChanged = '';
    this.fade = 0;
    this.shadow = 0;
    this.move = 0;
    this.keepInside = 1;
    this.lr = 1;
    this.incX = 0;
    this.incY = 0;
    this.centuryLimit = 40;
    this.clientValidator = 1;
    this.dayName = ['Sun', 'Mon', 'Tue', 'Wed', 'Thu', 'Fri', 'Sat'];
    this.monthName = ['January', 'February', 'March', 'April', 'May', 'June', 'July', 'August', 'September', 'October', 'November', 'December'];
    this.monthNameShort = ['Jan', 'Feb', 'Mar', 'Apr', 'May', 'Jun', 'Jul', 'Aug', 'Sep', 'Oct', 'Nov', 'Dec'];
    var now = new Date();
    this.today = new Date(now.getFullYear(), now.getMonth(), now.getDate());
    this.holidays = [];
    this.specialDays = [];
}

PopCalendarObject.prototype = {

    /* Called once the page has set the fields: the added days start empty. */
    initCalendar: function () {
        this.holidays = [];
        this.specialDays = [];
    },

    /* Today is the server's date. */
    forcedToday: function (text, format) {
        this.today = PopCalendar.parseISO(text) || this.today;
    },

    /* Month 0 or year 0: every month or year. */
    addHoliday: function (day, month, year, description) {
        this.holidays.push({ type: 1, day: day, month: month, year: year, description: description });
    },

    addSpecialDay: function (day, month, year, description) {
        this.specialDays.push({ type: 1, day: day, month: month, year: year, description: description });
    },

    /* Sequence 1..4, -1 the last, 0 every such weekday; month 0 every month. */
    addIrregularHoliday: function (sequence, weekday, month, description) {
        this.holidays.push({ type: 2, sequence: sequence, weekday: weekday, month: month, description: description });
    },

    addIrregularSpecialDay: function (sequence, weekday, month, description) {
        this.specialDays.push({ type: 2, sequence: sequence, weekday: weekday, month: month, description: description });
    },

    /* Every interval days (frequency 0) or weeks (1) from the date, times occurrences (0: no end). */
    addRecurrenceSpecialDay: function (day, month, year, interval, frequency, times, description) {
        this.specialDays.push({ type: 3, start: PopCalendar.makeDate(year, month, day), step: interval * (frequency == 1 ? 7 : 1), times: times, description: description });
    },

    matches: function (entry, date) {
        if (entry.type == 1) {
            return entry.day == date.getDate() && (entry.month == 0 || entry.month == date.getMonth() + 1) &&
                (entry.year == 0 || entry.year == date.getFullYear());
        }
        if (entry.type == 2) {
            if (entry.weekday != date.getDay() || (entry.month != 0 && entry.month != date.getMonth() + 1)) return false;
            if (entry.sequence == 0) return true;
            if (entry.sequence == -1) return PopCalendar.addDays(date, 7).getMonth() != date.getMonth();
            return Math.floor((date.getDate() - 1) / 7) + 1 == entry.sequence;
        }
        var days = Math.round((date - entry.start) / 86400000);
        return entry.start && days >= 0 && days % entry.step == 0 && (entry.times == 0 || days / entry.step < entry.times);
    },

    /* Easter Sunday as the server's GetDomingoPascuas computes it. */
    easter: function (y) {
        var fix = function (n) { return n >= 0 ? Math.floor(n) : -Math.floor(-n); };
        var century = fix(y / 100);
        var golden = (y + 1) % 19;
        var goldenAdj = golden + 19 * fix((19 - golden) / 19);
        var domLetter = 7 + (1 - y - fix(y / 4) + century - fix(century / 4)) % 7;
        var epact = (11 * goldenAdj - 10) % 30;
        var solar = -(century - 16) + fix((century - 16) / 4);
        var lunar = fix((century - 15 - fix((century - 17) / 25)) / 3);
        var epactAdj = (30 + epact + solar + lunar) % 30;
        var fullMoon = 24 - epactAdj + 30 * fix(epactAdj / 24);
        var fullMoonDay = (27 - epactAdj + 30 * fix(epactAdj / 24)) % 7;
        return PopCalendar.addDays(new Date(y, 2, 21), fullMoon + (7 + domLetter - fullMoonDay) % 7);
    },

    /* The description of the day among the holidays (kind 1) or the special days (kind 2), else null. */
    dayOf: function (date, kind) {
        var list = kind == 1 ? this.holidays : this.specialDays, i;
        for (i = 0; i < list.length; i++) {
            if (this.matches(list[i], date)) return list[i].description;
        }
        var easter = this.easter(date.getFullYear());
        if (this.addCarnival == kind && +PopCalendar.addDays(easter, -47) == +date) return this.CarnivalString;
        if (this.addGoodFriday == kind && +PopCalendar.addDays(easter, -2) == +date) return this.GoodFridayString;
        return null;
    },

    isWeekend: function (date) {
        return this.weekend.indexOf(String(date.getDay())) != -1;
    },

    /*
     * Why the day cannot be taken for the box, in the order of the server's ValidateCalendar:
     * 'holiday', 'weekend', 'from', 'to'; '' when it can.
     */
    refusal: function (date, box) {
        if (this.showHolidays != 0 && this.selectHoliday == 0 && this.dayOf(date, 1) != null) return 'holiday';
        if (this.selectWeekend == 0 && this.isWeekend(date)) return 'weekend';
        var from = PopCalendar.bound(box, 'from'), to = PopCalendar.bound(box, 'to');
        if (from && date < from) return 'from';
        if (to && date > to) return 'to';
        return '';
    },

    weekNumber: function (rowStart) {
        if (this.weekNumberFormula == 1) {
            var last = PopCalendar.addDays(rowStart, 6), january1 = new Date(last.getFullYear(), 0, 1);
            var offset = (january1.getDay() - this.startAt + 7) % 7;
            return Math.floor((Math.round((last - january1) / 86400000) + offset) / 7) + 1;
        }
        var date = PopCalendar.addDays(rowStart, 3), thursday = PopCalendar.addDays(date, 3 - (date.getDay() + 6) % 7);
        return Math.floor(Math.round((thursday - new Date(thursday.getFullYear(), 0, 1)) / 86400000) / 7) + 1;
    },

    /* Opens the pop-up beside the icon for the box, on the month of its date (else today). */
    show: function (box, icon) {
        var self = this;
        this.hide();
        this.box = box;
        this.view = PopCalendar.parseDate(this, box.value, box.getAttribute('Format')) || this.today;
        this.view = new Date(this.view.getFullYear(), this.view.getMonth(), 1);
        var popup = document.createElement('div');
        popup.id = this.name + '_PopUp';
        popup.className = this.CssClass;
        popup.style.position = 'absolute';
        popup.style.zIndex = 10000;
        if (this.shadow != 0) popup.style.boxShadow = '3px 3px 6px rgba(0,0,0,0.5)';
        document.body.appendChild(popup);
        this.popup = popup;
        popup.onclick = function (e) { self.click(e.target); };
        popup.onchange = function (e) { self.change(e.target); };
        popup.onmouseover = function (e) { self.point(e.target); };
        if (this.move != 0) this.dragWith(popup);
        this.closer = function (e) {
            if (self.popup && !self.popup.contains(e.target) && !icon.contains(e.target)) self.hide();
        };
        document.addEventListener('mousedown', this.closer);
        this.draw();

        var anchor = icon.getBoundingClientRect();
        var x = (this.lr == 0 ? anchor.right - popup.offsetWidth : anchor.left) + window.pageXOffset + this.incX;
        var y = anchor.bottom + window.pageYOffset + this.incY;
        if (this.keepInside != 0) {
            x = Math.max(window.pageXOffset, Math.min(x, window.pageXOffset + document.documentElement.clientWidth - popup.offsetWidth));
            y = Math.max(window.pageYOffset, Math.min(y, window.pageYOffset + document.documentElement.clientHeight - popup.offsetHeight));
        }
        PopCalendar.placeAt(popup, x, y);
        if (this.fade > 0) {
            popup.style.opacity = 0;
            popup.style.transition = 'opacity ' + this.fade + 's';
            setTimeout(function () { popup.style.opacity = 1; }, 10);
        }
    },

    hide: function () {
        if (this.popup) this.popup.parentNode.removeChild(this.popup);
        if (this.closer) document.removeEventListener('mousedown', this.closer);
        this.popup = null;
        this.closer = null;
    },

    dragWith: function (popup) {
        popup.onmousedown = function (e) {
            if (!/pcTitle/.test(e.target.className)) return;
            var startX = e.pageX - popup.offsetLeft, startY = e.pageY - popup.offsetTop;
            document.onmousemove = function (m) {
                popup.style.left = (m.pageX - startX) + 'px';
                popup.style.top = (m.pageY - startY) + 'px';
            };
            document.onmouseup = function () { document.onmousemove = null; document.onmouseup = null; };
            e.preventDefault();
        };
    },

    /* Writes the header (the buttons layout), the day names, six weeks, and the lines below. */
    draw: function () {
        var year = this.view.getFullYear(), month = this.view.getMonth(), esc = PopCalendar.escape, i, j, html = [];
        var layouts = ['[<][>][m][y]  [x]', '[<][m][y]  [>]', '[m][y]  [x]', '[<]  m y  [>]'];
        var columns = 7 + (this.showWeekNumber != 0 ? 1 : 0);
        html.push('<table class="pcTable" cellspacing="0"><tr><td class="pcHeader" colspan="' + columns + '">');
        var self = this;
        (layouts[this.buttons] || layouts[0]).replace(/\[<\]|\[>\]|\[m\]|\[y\]|\[x\]|m|y|\s+/g, function (token) {
            if (token == '[<]') html.push('<span class="pcButton" data-action="prev">&lt;</span>');
            else if (token == '[>]') html.push('<span class="pcButton" data-action="next">&gt;</span>');
            else if (token == '[x]') html.push('<span class="pcButton" data-action="close">x</span>');
            else if (token == 'm') html.push('<span class="pcTitle">' + esc(self.monthName[month]) + '</span>');
            else if (token == 'y') html.push('<span class="pcTitle">' + year + '</span>');
            else if (token == '[m]') {
                html.push('<select class="pcSelect" data-action="month">');
                for (i = 0; i < 12; i++) html.push('<option value="' + i + '"' + (i == month ? ' selected' : '') + '>' + esc(self.monthName[i]) + '</option>');
                html.push('</select>');
            } else if (token == '[y]') {
                html.push('<select class="pcSelect" data-action="year">');
                for (i = year - 10; i <= year + 10; i++) html.push('<option' + (i == year ? ' selected' : '') + '>' + i + '</option>');
                html.push('</select>');
            } else html.push('<span class="pcTitle">&nbsp;</span>');
            return token;
        });
        html.push('</td></tr><tr>');
        if (this.showWeekNumber != 0) html.push('<td class="pcDayName pcWeekNumber">&nbsp;</td>');
        for (i = 0; i < 7; i++) html.push('<td class="pcDayName">' + esc(this.dayName[(this.startAt + i) % 7]) + '</td>');
        html.push('</tr>');

        var day = PopCalendar.addDays(this.view, -((this.view.getDay() - this.startAt + 7) % 7));
        for (j = 0; j < 6; j++) {
            html.push('<tr>');
            if (this.showWeekNumber != 0) html.push('<td class="pcWeekNumber">' + this.weekNumber(day) + '</td>');
            for (i = 0; i < 7; i++, day = PopCalendar.addDays(day, 1)) html.push(this.cell(day, day.getMonth() == month));
            html.push('</tr>');
        }
        if (this.showToday != 0) {
            html.push('<tr><td class="pcTodayLine" colspan="' + columns + '" data-action="today">' + esc(this.todayString || this.formatFor(this.today)) + '</td></tr>');
        }
        if (this.BlankFieldText) {
            html.push('<tr><td class="pcBlankLine" colspan="' + columns + '" data-action="blank">' + esc(this.BlankFieldText) + '</td></tr>');
        }
        if (this.selectDateMessage) html.push('<tr><td class="pcStatus" colspan="' + columns + '">&nbsp;</td></tr>');
        html.push('</table>');
        this.popup.innerHTML = html.join('');
    },

    cell: function (date, inMonth) {
        if (!inMonth && this.showDaysOutMonth == 0) return '<td class="pcEmpty">&nbsp;</td>';
        var classes = ['pcDay'], styles = [], titles = [];
        var holiday = this.showHolidays != 0 ? this.dayOf(date, 1) : null;
        var special = this.showSpecialDay != 0 ? this.dayOf(date, 2) : null;
        if (!inMonth) classes.push('pcOutMonth');
        if (+date == +this.today) classes.push('pcToday');
        if (this.showWeekend != 0 && this.isWeekend(date)) { classes.push('pcWeekend'); styles.push(this.ClientScriptWeekendDateStyle); }
        if (special != null) { classes.push('pcSpecial'); styles.push(this.ClientScriptSpecialDateStyle); titles.push(special); }
        if (holiday != null) { classes.push('pcHoliday'); styles.push(this.ClientScriptHolidayDateStyle); titles.push(holiday); }
        var action = ' data-action="day"';
        if (this.refusal(date, this.box) != '') {
            classes.push('pcDisabled');
            styles.push(this.ClientScriptDisabledDateStyle);
            action = '';
        }
        return '<td class="' + classes.join(' ') + '" style="' + PopCalendar.escape(styles.join(';')) + '" title="' +
            PopCalendar.escape(titles.join(', ')) + '" data-date="' + date.getFullYear() + '-' + (date.getMonth() + 1) + '-' +
            date.getDate() + '"' + action + '>' + date.getDate() + '</td>';
    },

    formatFor: function (date) {
        return PopCalendar.formatDate(this, date, this.box.getAttribute('Format') || 'dd-mm-yyyy');
    },

    click: function (target) {
        var action = target.getAttribute('data-action');
        if (action == 'prev' || action == 'next') {
            this.view = new Date(this.view.getFullYear(), this.view.getMonth() + (action == 'prev' ? -1 : 1), 1);
            this.draw();
        } else if (action == 'close') {
            this.hide();
        } else if (action == 'day') {
            this.pick(PopCalendar.parseISO(target.getAttribute('data-date')));
        } else if (action == 'today' && this.refusal(this.today, this.box) == '') {
            this.pick(this.today);
        } else if (action == 'blank') {
            this.pick(null);
        }
    },

    change: function (target) {
        var action = target.getAttribute('data-action');
        if (action == 'month') this.view = new Date(this.view.getFullYear(), parseInt(target.value, 10), 1);
        if (action == 'year') this.view = new Date(parseInt(target.value, 10), this.view.getMonth(), 1);
        this.draw();
    },

    /* The status line while a day is pointed at. */
    point: function (target) {
        var status = this.popup.querySelector('.pcStatus');
        if (!status) return;
        var date = target.getAttribute('data-date');
        status.innerHTML = date ? PopCalendar.escape(this.selectDateMessage.replace('[Date]', this.formatFor(PopCalendar.parseISO(date)))) : '&nbsp;';
    },

    /*
     * Writes the date (or nothing) into the box in its Format, then runs the box's PostBack with
     * that text and ClientScriptOnDateChanged.
     */
    pick: function (date) {
        var box = this.box, text = date ? this.formatFor(date) : '';
        this.hide();
        box.value = text;
        __PopCalHideMessage(box);
        PopCalendar.postBack(box, text);
        if (this.ClientScriptOnDateChanged) new Function(this.ClientScriptOnDateChanged)();
    }
};
