// 联动下拉框:Box为放下拉框的容器ID,Input为存所选值的隐藏框ID,ID为当前值,Root为未选时的值,
// Text为首项文字,Fn为选择后调用的函数,Url为Ajax地址(不带.aspx,返回<select>列表)
function CreateSelect(Box, Input, ID, Root, Text, Fn, Url) {
    var B = $('#' + Box);
    function Add(Html) {
        $(Html).filter('select').each(function () {
            var S = $(this), Chosen = S.find('option[selected]').length > 0;
            S.prepend('<option value="">' + Text + '</option>');
            if (!Chosen) S.val('');
            S.change(function () {
                var V = S.val();
                S.nextAll('select').remove();
                $('#' + Input).val(V != '' ? V : (S.prevAll('select:first').val() || Root));
                if (V != '') $.get(Url + '.aspx', { ID: V, r: Math.random() }, Add);
                if (typeof Fn == 'function') Fn();
            });
            B.append(S);
        });
    }
    $.ajaxSetup({ mimeType: 'text/html; charset=gb2312' }); //回复为gb2312
    $.get(Url + '.aspx', { P: ID > 0 ? 2 : 0, ID: ID, r: Math.random() }, Add);
}
