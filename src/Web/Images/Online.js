// 在线用户列表（Online.aspx 用）。
// 页面先调 reshow(版块ID) 写出“显示/关闭详细列表”的链接，
// 再设 nowbodarid、myid、Count、pageCount、PageSize、page，调 showonlist(列表) 写出在线用户。
// 列表中每个用户以 %#!& 结尾，其中各项以 ^&%& 结尾：
// UserName, Action, ShowName, BoardID, Stats, ActionURL, UserGroupID, UserIP
var nowbodarid = 0, myid = '', Count = 0, pageCount = 1, PageSize = 30, page = 1;

function onlineurl(boardid, action, pagenum) {
	var url = 'Online.aspx?BoardID=' + boardid;
	if (action) url += '&Action=' + action;
	if (pagenum) url += '&Page=' + pagenum;
	return url;
}

function reshow(boardid) {
	var shown = /[?&]Action=[13](&|$)/i.test(location.search);
	if (shown) {
		document.write('<div><a href="' + onlineurl(boardid, 0, 0) + '">关闭详细列表</a></div>');
	} else {
		document.write('<div><a href="' + onlineurl(boardid, 1, 0) + '">显示详细列表</a></div>');
	}
}

function showonlist(list) {
	var users = list.split('%#!&');
	var html = '<table width="100%" cellspacing="0" cellpadding="2" border="0"><tr>';
	var n = 0, i, f, name, title;
	for (i = 0; i < users.length; i++) {
		if (users[i] == '') continue;
		f = users[i].split('^&%&');
		title = '目前位置：' + f[4] + '\n目前动作：' + f[1] + '\nIP：' + f[7];
		if (f[6] != '5' && f[0] != '' && (f[2] == '' || f[2] == f[0])) {
			// 会员：名字链接到用户信息
			name = '<a href="UserInfo.aspx?UserName=' + f[0] + '" title="' + title + '" target="_blank">' + f[0] + '</a>';
		} else {
			// 游客与隐身会员只显示 ShowName
			name = '<span title="' + title + '">' + (f[2] != '' ? f[2] : '游客') + '</span>';
		}
		// 名字下面写出所在的位置（页面名称或版块名称）
		html += '<td width="20%" valign="top">' + name + (f[4] != '' ? '<br><span style="color:gray">' + f[4] + '</span>' : '') + '</td>';
		n++;
		if (n % 5 == 0) html += '</tr><tr>';
	}
	if (n == 0) html += '<td>目前没有在线用户</td>';
	html += '</tr></table>';
	if (pageCount > 1) {
		html += '<div>共 ' + Count + ' 人在线，第 ' + page + '/' + pageCount + ' 页：';
		for (i = 1; i <= pageCount; i++) {
			if (i == page) html += ' <b>' + i + '</b>';
			else html += ' <a href="' + onlineurl(nowbodarid, 1, i) + '">' + i + '</a>';
		}
		html += '</div>';
	}
	document.write(html);
}
