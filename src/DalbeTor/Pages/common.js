// Bridge to the browser window. post(type, fields) sends a message; on(type, fn) receives the
// replies the window posts (they carry "type", some older ones "action").
const webview = window.chrome && window.chrome.webview;
const handlers = {};
function post(type, fields) { if (webview) webview.postMessage(Object.assign({ type }, fields || {})); }
function on(type, fn) { (handlers[type] = handlers[type] || []).push(fn); }
if (webview) webview.addEventListener('message', e => {
  const m = e.data || {};
  (handlers[m.type || m.action] || []).forEach(fn => fn(m));
});
window.addEventListener('error', e => post('log', { msg: location.pathname + ': ' + e.message }));

// Theme follows the browser's: asked once, again whenever settings change.
on('theme', m => {
  document.documentElement.dataset.theme = m.isDark ? 'dark' : 'light';
  if (m.accent) document.documentElement.style.setProperty('--accent', m.accent);
});
on('settings.changed', () => post('browser.theme'));
post('browser.theme');

const $ = s => document.querySelector(s);
function el(tag, attrs, ...kids) {
  const e = document.createElement(tag);
  for (const [k, v] of Object.entries(attrs || {})) {
    if (k.startsWith('on')) e.addEventListener(k.slice(2), v);
    else if (k === 'text') e.textContent = v;
    else if (v !== false && v != null) e.setAttribute(k, v === true ? '' : v);
  }
  for (const k of kids) if (k != null) e.append(k);
  return e;
}
// Objects serialized from C# may use PascalCase: read a field whatever its case.
function pick(o, key) {
  if (!o) return undefined;
  if (key in o) return o[key];
  const k = Object.keys(o).find(x => x.toLowerCase() === key.toLowerCase());
  return k === undefined ? undefined : o[k];
}
function ago(when) {
  const d = new Date(when);
  if (isNaN(d)) return '';
  const s = (Date.now() - d) / 1000;
  if (s < 60) return 'just now';
  if (s < 3600) return Math.floor(s / 60) + ' min ago';
  if (s < 86400) return Math.floor(s / 3600) + ' h ago';
  return d.toLocaleDateString();
}
function topbar(title) {
  const links = [['https://telriro.newtab/index.html', 'New tab'], ['history.html', 'History'], ['downloads.html', 'Downloads'],
    ['passwords.html', 'Passwords'], ['news.html', 'News'], ['apps.html', 'Apps'], ['settings.html', 'Settings']];
  document.body.prepend(el('div', { class: 'top' }, el('b', { text: title }),
    ...links.map(([href, text]) => el('a', { href, text }))));
  document.title = title;
}
