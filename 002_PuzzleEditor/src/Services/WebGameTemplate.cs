/*
 * Builds a browser slide puzzle as two text outputs: a static HTML page, and a script into which
 * the caller's settings and stage JSON are spliced. The page declares its screens and controls by
 * id, and the script finds them by those ids, so the two outputs must change together. At load,
 * the script reads the spliced data, restores cleared stage ids from localStorage under a key
 * derived from the title, and draws the stage list. Screens switch through one helper that shows a
 * single section at a time. Clearing a stage records its id, and that record also decides which
 * reward images the gallery lists.
 */
namespace PuzzleEditor.Services;

/// <summary>HTML テンプレートと JS を生成する。</summary>
internal static class WebGameTemplate
{
    /// <summary>
    /// Returns fixed markup with no inserted data. Only the stage select section starts visible.
    /// The game, clear, gallery and lightbox sections stay hidden by CSS until the script's show
    /// helper or lightbox handler sets their display, and the password area stays hidden unless the
    /// settings carry a gallery password. The page loads its script from the relative path game.js,
    /// so the text from GenerateJs has to be served beside this page under that name. The script
    /// reads element ids such as puzzle-area, moves and timer, so they must keep their spelling.
    /// </summary>
    public static string GenerateHtml() => """
<!DOCTYPE html>
<html lang="ja">
<head>
<meta charset="UTF-8">
<meta name="viewport" content="width=device-width,initial-scale=1.0">
<title>Slide Puzzle</title>
<style>
* { box-sizing: border-box; margin: 0; padding: 0; }
body { background: #1a1a2e; color: #e0e0e0;
       font-family: 'Segoe UI', sans-serif;
       display: flex; flex-direction: column; align-items: center; min-height: 100vh; }
h1 { margin: 24px 0 16px; font-size: 1.8rem; color: #fff; }

/* ---- Stage Select ---- */
#stage-select { width: 100%; max-width: 480px; padding: 0 16px 24px; }
#stage-list   { display: flex; flex-direction: column; gap: 10px; }
.stage-btn {
    display: flex; align-items: center; gap: 12px;
    background: #16213e; border: none; border-radius: 10px;
    padding: 8px 16px 8px 8px; color: #e0e0e0; font-size: 1rem;
    cursor: pointer; transition: background .15s; width: 100%; text-align: left;
}
.stage-btn:hover { background: #0f3460; }
.stage-thumb {
    width: 80px; height: 60px; flex-shrink: 0;
    border-radius: 6px; background: #0a0a1a no-repeat center/cover;
    overflow: hidden;
}
.stage-info { display: flex; flex-direction: column; gap: 4px; }
.stage-name { font-weight: bold; }
.stage-grid { font-size: 0.85rem; color: #aaa; }
.stage-clear-mark { font-size: 0.78rem; color: #4caf50; font-weight: bold; }

/* ---- Gallery Open Button (Stage Select) ---- */
#gallery-open-btn {
    margin-top: 16px; padding: 12px 16px; width: 100%;
    background: #16213e; color: #ffd700;
    border: 1px solid #0f3460; border-radius: 10px;
    cursor: pointer; font-size: 0.95rem; font-weight: bold;
    transition: background .15s;
}
#gallery-open-btn:hover { background: #0f3460; }

/* ---- Password Area ---- */
#password-area {
    margin-top: 16px; padding: 16px;
    background: #16213e; border-radius: 10px;
    display: flex; flex-direction: column; gap: 10px;
}
#password-area h3 { font-size: 0.95rem; color: #aaa; }
.pw-row { display: flex; gap: 8px; }
#pw-input {
    flex: 1; padding: 8px 12px; border-radius: 6px;
    border: 1px solid #0f3460; background: #0a0a1a;
    color: #e0e0e0; font-size: 0.95rem;
}
#pw-btn {
    padding: 8px 16px; background: #0f3460; color: #e0e0e0;
    border: none; border-radius: 6px; cursor: pointer; font-size: 0.95rem;
    transition: background .15s;
}
#pw-btn:hover { background: #e94560; }
#pw-msg { font-size: 0.85rem; min-height: 1.2em; }
#pw-msg.ok  { color: #4caf50; }
#pw-msg.err { color: #e94560; }
#gallery-btn {
    padding: 10px; background: #0f3460; color: #ffd700;
    border: none; border-radius: 6px; cursor: pointer; font-size: 0.95rem;
    font-weight: bold; transition: background .15s;
}
#gallery-btn:hover { background: #e94560; }

/* ---- Game ---- */
#game-wrapper {
    display: none; flex-direction: column;
    align-items: center; padding: 16px;
}
#hud { display: flex; gap: 28px; margin-bottom: 12px; font-size: 1.1rem; }
#puzzle-area { background: #222; }
.tile { background-repeat: no-repeat; cursor: pointer; }
.tile:hover { filter: brightness(1.12); }
.action-btn {
    margin-top: 14px; padding: 10px 28px; background: #0f3460;
    color: #e0e0e0; border: none; border-radius: 8px;
    cursor: pointer; font-size: 1rem; transition: background .15s;
}
.action-btn:hover { background: #e94560; }

/* ---- Clear ---- */
#clear-screen {
    display: none; flex-direction: column;
    align-items: center; padding: 24px 16px;
    text-align: center; gap: 16px;
}
#clear-screen h2 { font-size: 2.2rem; color: #ffd700; }
.stats div { margin: 4px 0; font-size: 1.1rem; color: #ccc; }
#reward-img {
    max-width: min(480px, 90vw); max-height: 50vh;
    border-radius: 8px; object-fit: contain;
}

/* ---- Gallery ---- */
#gallery-screen {
    display: none; flex-direction: column;
    align-items: center; padding: 24px 16px; width: 100%; max-width: 680px;
    gap: 20px;
}
#gallery-screen h2 { font-size: 1.8rem; color: #ffd700; }
#gallery-empty { color: #aaa; font-size: 0.95rem; }
#gallery-grid {
    display: grid;
    grid-template-columns: repeat(auto-fill, minmax(180px, 1fr));
    gap: 12px; width: 100%;
}
.gallery-item { display: flex; flex-direction: column; align-items: center; gap: 6px; }
.gallery-item-label { font-size: 0.82rem; color: #aaa; }
.gallery-thumb {
    width: 100%; aspect-ratio: 16/9;
    object-fit: cover; border-radius: 8px;
    cursor: pointer; transition: transform .15s, filter .15s;
    border: 2px solid transparent;
}
.gallery-thumb:hover { transform: scale(1.04); filter: brightness(1.1); border-color: #ffd700; }

/* ---- Lightbox ---- */
#lightbox {
    display: none; position: fixed; inset: 0;
    background: rgba(0,0,0,.85); z-index: 100;
    justify-content: center; align-items: center;
}
#lightbox-img {
    max-width: 92vw; max-height: 88vh;
    border-radius: 8px; object-fit: contain;
}
#lightbox-close {
    position: absolute; top: 16px; right: 20px;
    background: none; border: none; color: #fff;
    font-size: 2rem; cursor: pointer; line-height: 1;
}
</style>
</head>
<body>
<h1 id="game-title">Slide Puzzle</h1>

<!-- Stage Select -->
<div id="stage-select">
  <div id="stage-list"></div>
  <button id="gallery-open-btn">ギャラリー</button>
  <div id="password-area" style="display:none">
    <h3>ギャラリー全解放パスワード</h3>
    <div class="pw-row">
      <input id="pw-input" type="password" placeholder="パスワードを入力">
      <button id="pw-btn">解放</button>
    </div>
    <div id="pw-msg"></div>
    <button id="gallery-btn" style="display:none">全ステージを表示</button>
  </div>
</div>

<!-- Game -->
<div id="game-wrapper">
  <div id="hud">
    <span>Moves:&nbsp;<b id="moves">0</b></span>
    <span>Time:&nbsp;<b id="timer">00:00</b></span>
  </div>
  <div id="puzzle-area"></div>
  <button id="back-btn" class="action-btn">&#8592; Stage Select</button>
</div>

<!-- Clear -->
<div id="clear-screen">
  <h2>CLEAR!</h2>
  <div class="stats">
    <div>Moves:&nbsp;<b id="clear-moves">0</b></div>
    <div>Time:&nbsp;<b id="clear-time">00:00</b></div>
  </div>
  <img id="reward-img" src="" alt="Reward">
  <button id="clear-back-btn" class="action-btn">&#8592; Stage Select</button>
</div>

<!-- Gallery -->
<div id="gallery-screen">
  <h2>ギャラリー</h2>
  <p id="gallery-empty" style="display:none">まだクリアしたステージがありません</p>
  <div id="gallery-grid"></div>
  <button id="gallery-back-btn" class="action-btn">&#8592; Stage Select</button>
</div>

<!-- Lightbox -->
<div id="lightbox">
  <button id="lightbox-close">&times;</button>
  <img id="lightbox-img" src="" alt="">
</div>

<script src="game.js"></script>
</body>
</html>
""";

    /// <summary>
    /// Puts the two arguments in place of the placeholder tokens exactly as given, so each must
    /// already be a valid script expression. stagesJson is read as an object whose Stages array
    /// lists the stages, and a missing array yields no stages. The board holds row-major tile
    /// numbers, with rows*cols-1 as the blank. Each tile is drawn by shifting the shared image, so
    /// with 3 columns and 100px square tiles, tile 5 sits at -200px -100px. Shuffling makes 200
    /// random legal blank moves from the solved state, so every board stays solvable. A positive
    /// TimeLimitSeconds turns the clock into a countdown.
    /// </summary>
    public static string GenerateJs(string settingsJson, string stagesJson) => """
'use strict';

// ---- Inlined build data ----
const _SETTINGS = __SETTINGS__;
const _STAGES   = __STAGES__;

// ---- Constants ----
const CONTENT = 'Content/';

// ---- State ----
let settings = {}, stages = [], cur = null;
let board = [], emptyR = 0, emptyC = 0;
let moves = 0, startTime = 0, timerId = null;
let tW = 0, tH = 0, tileEls = [];
let galleryUnlocked = false;
let clearedSet = new Set();

const $ = id => document.getElementById(id);

// ---- Progress (localStorage) ----
function progressKey() {
    return 'sp_cleared_' + (settings.Title || 'default').replace(/\s+/g, '_');
}
function loadProgress() {
    try {
        const d = localStorage.getItem(progressKey());
        if (d) clearedSet = new Set(JSON.parse(d));
    } catch {}
}
function saveProgress(stageId) {
    clearedSet.add(stageId);
    try { localStorage.setItem(progressKey(), JSON.stringify([...clearedSet])); } catch {}
    updateGalleryBtn();
}
function updateGalleryBtn() {
    const btn = $('gallery-open-btn');
    if (!btn) return;
    const n = stages.filter(s => clearedSet.has(s.Id) && s.RewardImagePath).length;
    btn.textContent = n > 0 ? `ギャラリー (${n})` : 'ギャラリー';
}

// ---- Init ----
function init() {
    settings = _SETTINGS;
    stages   = _STAGES.Stages ?? [];
    loadProgress();
    document.title = $('game-title').textContent = settings.Title || 'Slide Puzzle';
    buildStageList();
    updateGalleryBtn();
    initPasswordArea();
    initGalleryButton();
    show('stage-select');
}

// ---- Stage Select ----
function buildStageList() {
    const list = $('stage-list');
    list.innerHTML = '';
    stages.forEach((stage, i) => {
        const btn = document.createElement('button');
        btn.className = 'stage-btn';

        const thumb = document.createElement('div');
        thumb.className = 'stage-thumb';
        if (stage.PuzzleImagePath)
            thumb.style.backgroundImage = `url('${CONTENT + stage.PuzzleImagePath}')`;

        const info = document.createElement('div');
        info.className = 'stage-info';
        info.innerHTML =
            `<span class="stage-name">Stage ${String(stage.Level).padStart(2, '0')}</span>` +
            `<span class="stage-grid">${stage.Grid.Columns}&times;${stage.Grid.Rows}</span>`;

        if (clearedSet.has(stage.Id)) {
            const badge = document.createElement('span');
            badge.className = 'stage-clear-mark';
            badge.textContent = '✓ Cleared';
            info.appendChild(badge);
        }

        btn.appendChild(thumb);
        btn.appendChild(info);
        btn.addEventListener('click', () => startStage(i));
        list.appendChild(btn);
    });
}

// ---- Gallery Button (Stage Select) ----
function initGalleryButton() {
    const btn = $('gallery-open-btn');
    if (btn) btn.addEventListener('click', () => { buildGallery(); show('gallery-screen'); });
}

// ---- Password / Full Gallery Unlock ----
function initPasswordArea() {
    if (!settings.GalleryPassword) return;
    $('password-area').style.display = '';

    $('pw-btn').addEventListener('click', tryPassword);
    $('pw-input').addEventListener('keydown', e => { if (e.key === 'Enter') tryPassword(); });
    $('gallery-btn').addEventListener('click', () => { buildGallery(); show('gallery-screen'); });
}

function tryPassword() {
    const val  = $('pw-input').value;
    const msg  = $('pw-msg');
    if (val === settings.GalleryPassword) {
        msg.textContent = '全ステージを解放しました！';
        msg.className = 'ok';
        galleryUnlocked = true;
        $('gallery-btn').style.display = '';
        $('pw-input').disabled = true;
        $('pw-btn').disabled   = true;
    } else {
        msg.textContent = 'パスワードが違います';
        msg.className = 'err';
    }
}

function buildGallery() {
    const grid  = $('gallery-grid');
    const empty = $('gallery-empty');
    grid.innerHTML = '';

    const visible = stages.filter(s =>
        s.RewardImagePath && (galleryUnlocked || clearedSet.has(s.Id))
    );

    if (visible.length === 0) {
        if (empty) empty.style.display = '';
        return;
    }
    if (empty) empty.style.display = 'none';

    visible.forEach(stage => {
        const item = document.createElement('div');
        item.className = 'gallery-item';

        const img = document.createElement('img');
        img.className = 'gallery-thumb';
        img.src = CONTENT + stage.RewardImagePath;
        img.alt = `Stage ${String(stage.Level).padStart(2, '0')}`;
        img.addEventListener('click', () => openLightbox(img.src));

        const label = document.createElement('div');
        label.className = 'gallery-item-label';
        label.textContent = `Stage ${String(stage.Level).padStart(2, '0')}`;

        item.appendChild(img);
        item.appendChild(label);
        grid.appendChild(item);
    });
}

function openLightbox(src) {
    $('lightbox-img').src = src;
    $('lightbox').style.display = 'flex';
}

// ---- Start Stage ----
function startStage(idx) {
    cur   = stages[idx];
    moves = 0;
    $('moves').textContent = '0';
    $('timer').textContent = fmt(0);

    const { Columns: cols, Rows: rows } = cur.Grid;
    board = Array.from({ length: rows }, (_, r) =>
                Array.from({ length: cols }, (_, c) => r * cols + c));
    emptyR = rows - 1;
    emptyC = cols  - 1;
    doShuffle(200);

    show('game-wrapper');
    const area = $('puzzle-area');
    area.innerHTML = '<p style="padding:20px;color:#888">Loading...</p>';

    // A picture that arrives after the player has left this stage is ignored.
    const stage = cur;
    const left = () => cur !== stage || $('game-wrapper').style.display === 'none';
    const img = new Image();
    img.onload = () => {
        if (left()) return;
        const maxW = Math.min(window.innerWidth  - 40,  600);
        const maxH = Math.min(window.innerHeight - 180, 600);
        const ar = img.naturalWidth / img.naturalHeight;
        let dW, dH;
        if (ar >= maxW / maxH) { dW = maxW; dH = Math.round(maxW / ar); }
        else                   { dH = maxH; dW = Math.round(maxH * ar); }
        tW = Math.max(1, Math.floor(dW / cols));
        tH = Math.max(1, Math.floor(dH / rows));
        buildGrid();
        updateTiles();
        startTimer();
    };
    img.onerror = () => {
        if (left()) return;
        area.innerHTML = '<p style="padding:20px;color:#e94560">Failed to load image</p>';
    };
    img.src = CONTENT + cur.PuzzleImagePath;
}

// ---- Grid (CSS background-image, no canvas) ----
function buildGrid() {
    const { Columns: cols, Rows: rows } = cur.Grid;
    const bgSrc  = `url('${CONTENT + cur.PuzzleImagePath}')`;
    const totalW = tW * cols;
    const totalH = tH * rows;
    const area = $('puzzle-area');
    area.style.cssText =
        `display:grid;` +
        `grid-template-columns:repeat(${cols},${tW}px);` +
        `gap:2px;background:#222;` +
        `width:${totalW + 2 * (cols - 1)}px;` +
        `height:${totalH + 2 * (rows - 1)}px;`;
    tileEls = [];
    area.innerHTML = '';
    for (let r = 0; r < rows; r++) {
        for (let c = 0; c < cols; c++) {
            const div = document.createElement('div');
            div.className = 'tile';
            div.style.cssText =
                `width:${tW}px;height:${tH}px;` +
                `background-image:${bgSrc};` +
                `background-size:${totalW}px ${totalH}px;`;
            div.addEventListener('click', () => slideAt(r, c));
            area.appendChild(div);
            tileEls.push(div);
        }
    }
}

function updateTiles() {
    const { Columns: cols, Rows: rows } = cur.Grid;
    const empty = rows * cols - 1;
    for (let r = 0; r < rows; r++) {
        for (let c = 0; c < cols; c++) {
            const t   = board[r][c];
            const div = tileEls[r * cols + c];
            if (t === empty) {
                div.style.visibility = 'hidden';
            } else {
                div.style.visibility = '';
                div.style.backgroundPosition =
                    `${-(t % cols) * tW}px ${-Math.floor(t / cols) * tH}px`;
            }
        }
    }
}

// ---- Board ----
function doShuffle(n) {
    const { Columns: cols, Rows: rows } = cur.Grid;
    const dirs = [[-1,0],[1,0],[0,-1],[0,1]];
    for (let i = 0; i < n; i++) {
        const ok = dirs.filter(([dr, dc]) => {
            const nr = emptyR + dr, nc = emptyC + dc;
            return nr >= 0 && nr < rows && nc >= 0 && nc < cols;
        });
        const [dr, dc] = ok[Math.random() * ok.length | 0];
        const nr = emptyR + dr, nc = emptyC + dc;
        [board[emptyR][emptyC], board[nr][nc]] = [board[nr][nc], board[emptyR][emptyC]];
        emptyR = nr; emptyC = nc;
    }
}

function slideAt(cr, cc) {
    const { Columns: cols, Rows: rows } = cur.Grid;
    const empty = rows * cols - 1;
    if (cr === emptyR && cc !== emptyC) {
        const d = cc < emptyC ? 1 : -1;
        for (let c = emptyC; c !== cc; c -= d) board[emptyR][c] = board[emptyR][c - d];
        board[emptyR][cc] = empty; emptyC = cc;
    } else if (cc === emptyC && cr !== emptyR) {
        const d = cr < emptyR ? 1 : -1;
        for (let r = emptyR; r !== cr; r -= d) board[r][emptyC] = board[r - d][emptyC];
        board[cr][emptyC] = empty; emptyR = cr;
    } else { return; }
    $('moves').textContent = ++moves;
    updateTiles();
    if (solved()) onClear();
}

function solved() {
    const { Columns: cols, Rows: rows } = cur.Grid;
    for (let r = 0; r < rows; r++)
        for (let c = 0; c < cols; c++)
            if (board[r][c] !== r * cols + c) return false;
    return true;
}

// ---- Timer ----
function startTimer() {
    stopTimer();
    startTime = Date.now();
    timerId = setInterval(() => {
        const el  = (Date.now() - startTime) / 1000 | 0;
        const lim = cur.ClearConditions?.TimeLimitSeconds ?? 0;
        if (lim > 0 && el >= lim) {
            stopTimer(); $('timer').textContent = fmt(0);
            alert('Time up!'); show('stage-select'); return;
        }
        $('timer').textContent = fmt(lim > 0 ? lim - el : el);
    }, 500);
}
function stopTimer() { if (timerId) { clearInterval(timerId); timerId = null; } }
function fmt(s) {
    return String(s / 60 | 0).padStart(2, '0') + ':' + String(s % 60).padStart(2, '0');
}

// ---- Clear ----
function onClear() {
    stopTimer();
    saveProgress(cur.Id);
    const el = (Date.now() - startTime) / 1000 | 0;
    $('clear-moves').textContent = moves;
    $('clear-time').textContent  = fmt(el);
    const rimg = $('reward-img');
    if (cur.RewardImagePath) {
        rimg.src = CONTENT + cur.RewardImagePath;
        rimg.style.display = '';
    } else {
        rimg.style.display = 'none';
    }
    show('clear-screen');
}

// ---- Buttons ----
$('back-btn'      ).addEventListener('click', () => { stopTimer(); show('stage-select'); });
$('clear-back-btn').addEventListener('click', () => { buildStageList(); updateGalleryBtn(); show('stage-select'); });
$('gallery-back-btn').addEventListener('click', () => show('stage-select'));
$('lightbox').addEventListener('click', e => {
    if (e.target === $('lightbox') || e.target === $('lightbox-close'))
        $('lightbox').style.display = 'none';
});

// ---- Util ----
function show(id) {
    const types = {
        'stage-select':  'block',
        'game-wrapper':  'flex',
        'clear-screen':  'flex',
        'gallery-screen':'flex',
    };
    Object.entries(types).forEach(([sid, disp]) => {
        const el = $(sid);
        if (el) el.style.display = sid === id ? disp : 'none';
    });
}

window.addEventListener('load', init);
""".Replace("__SETTINGS__", settingsJson)
   .Replace("__STAGES__",   stagesJson);
}
