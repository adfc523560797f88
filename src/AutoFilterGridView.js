// Client script of AutoFilterGridView: filter box validation, Clear and the three-state checkbox filter.

// Marks a filter box whose text fails the pattern and keeps that text from being posted.
function ValidateAutoFilter(ctl, pattern) {
    var valid = pattern.test(ctl.value);
    ctl.style.backgroundColor = valid ? '' : '#fcc';
    if (valid) {
        ctl.name = ctl.id;
    } else {
        ctl.removeAttribute('name');
    }
}

// Empties every filter: boxes, selects (to their empty option) and three-state checkboxes (to "any").
function ClearAllFilters() {
    var filters = document.querySelectorAll('.autoFilter');
    for (var i = 0; i < filters.length; i++) {
        if (filters[i].triValue) {
            SetAutoFilterTriState(filters[i], '');
        } else if (filters[i].tagName === 'SELECT') {
            filters[i].selectedIndex = 0;
        } else {
            filters[i].value = '';
        }
    }
}

// Shows a three-state checkbox as '' (any), 'True' (ticked) or 'False' (unticked); its hidden twin posts that value.
function SetAutoFilterTriState(box, value) {
    box.triValue.value = value;
    box.triValue.disabled = value === '';
    box.checked = value === 'True';
    box.indeterminate = value === '';
}

// A three-state checkbox steps any -> ticked -> unticked -> any, and posts True, False or nothing under its name.
document.addEventListener('DOMContentLoaded', function () {
    var boxes = document.querySelectorAll('input.autoFilter.tri');
    var next = { '': 'True', 'True': 'False', 'False': '' };
    for (var i = 0; i < boxes.length; i++) {
        var box = boxes[i];
        box.triValue = document.createElement('input');
        box.triValue.type = 'hidden';
        box.triValue.name = box.name;
        box.removeAttribute('name');
        box.parentNode.insertBefore(box.triValue, box);
        SetAutoFilterTriState(box, box.getAttribute('data-indeterminate') === 'True' ? '' : (box.checked ? 'True' : 'False'));
        box.onclick = function () {
            SetAutoFilterTriState(this, next[this.triValue.value]);
        };
    }
});
