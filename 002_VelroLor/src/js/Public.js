// 前台公用脚本
// Ajax回复按gb2312读取(服务器的响应头不带字符集)
jQuery.ajaxSetup({ mimeType: 'text/html; charset=gb2312' });
// 注册时的检查:o为输入框,u为检查地址,s为不通过时的提示
function Check(o, u, s) {
    jQuery.get(u + escape(o.value) + '&r=' + Math.random(), function (r) { jQuery('#' + o.name + 'Tip').text(r == 'true' ? '\u53ef\u4ee5\u4f7f\u7528' : s); });
}
// 以Ajax提交评论、举报、留言表单(escape后提交,服务器按%u解码),提示回复的文字
function Send(f) {
    var d = [];
    jQuery(f).find('input[name],textarea').each(function () { d.push(this.name + '=' + escape(this.value).replace(/\+/g, '%2B')); });
    jQuery.post(f.action, d.join('&'), function (r) { alert(r.replace(/<[^>]*>|\u8fd4\u56de|\u9519\u8bef\u63d0\u793a/g, '').replace(/\s+/g, ' ')); jQuery(f).find('[name=Proof]').val(''); });
    return false;
}
// 点验证码输入框时显示新的验证码图片(同一页有多个验证码时只有最后取的有效)
function Code(o) {
    jQuery(o).next('img').attr('src', '/GetCode.aspx?' + Math.random());
}
// 读取评论:ID为信息或新闻的ID,T为0信息、1新闻
function Comments(ID, T) {
    jQuery.get('/Ajax/CommentsJSON.aspx', { ID: ID, t: T, r: Math.random() }, function (d) {
        var o = eval('(' + d + ')'), h = '';
        for (var i = 0; i < o.comments.length; i++) h += '<li>' + o.comments[i].u_username + ' ' + o.comments[i].c_date + '\uff1a' + o.comments[i].c_text + '</li>';
        jQuery('#Comments').html(h || '<li>\u6682\u65e0\u8bc4\u8bba</li>');
        jQuery('#Counts').text(o.counts);
    });
}
// 上传完成(upload.aspx调用):t为1时追加到输入框,否则替换
function UpReturn(err, msg, t, id) {
    if (err != '') { alert(err); return; }
    var o = document.getElementById(id);
    o.value = (t == 1 && o.value != '' ? o.value + ',' : '') + msg;
}
// 收藏信息
function Favorite(ID) {
    jQuery.get('/Ajax/InfoFavorites.aspx?ID=' + ID + '&r=' + Math.random(), function (r) { alert(r == '1' ? '\u6536\u85cf\u6210\u529f' : r == '2' ? '\u5df2\u7ecf\u6536\u85cf\u8fc7\u4e86' : '\u8bf7\u5148\u767b\u5f55'); });
}
